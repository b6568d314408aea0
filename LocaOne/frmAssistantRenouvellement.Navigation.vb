' Runs the button and combo events of a multi-pane renewal wizard, using the form's PaneLevel as
' the current step. The Suivant handler checks the current pane, moves forward and loads the data
' of the pane it reaches. On the last pane it instead builds a confirmation message from the
' selected grid rows and calls the validation routine. The back handler follows the same pane-skip
' rule, and values pass between panes through user data sources such as NumContrat, RIB, RUM and
' Souche.
Imports LorriNo

Partial Module frmAssistantRenouvellement

    ''' <summary>
    ''' PaneLevel runs from 1 to frmAssistantRenouvellement_NbEcran; below that limit a click tries
    ''' to move forward, and at the limit it is the final confirmation.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_bSuivant_Click(ByVal pFormUID As String)
        Dim stMsg As String
        Dim reponse As Integer

        If SBOforms.Item(pFormUID).PaneLevel < frmAssistantRenouvellement_NbEcran Then
            If SBOforms.Item(pFormUID).PaneLevel = 1 Then
                ' Only the first selected row in row order is used, and its column 0 goes into
                ' NumContrat; with no selection NumContrat is cleared, so the check below stops
                ' the move.
                If CType(CType(SBOforms.Item(pFormUID).Items, SAPbouiCOM.Items).Item("gSelCTR").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Count >= 1 Then
                    SBOTools.SetValDataSource(pFormUID, "NumContrat", CType(CType(SBOforms.Item(pFormUID).Items, SAPbouiCOM.Items).Item("gSelCTR").Specific, SAPbouiCOM.Grid).DataTable.GetValue(0, CType(CType(SBOforms.Item(pFormUID).Items, SAPbouiCOM.Items).Item("gSelCTR").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString(), True)
                Else
                    SBOTools.SetValDataSource(pFormUID, "NumContrat", "", True)
                End If
            End If

            If SBOforms.Item(pFormUID).PaneLevel = 1 Then
                ' This reads the NumContrat value written just above, so these two blocks must
                ' stay in this order.
                If SBOTools.GetValDataSource(pFormUID, "NumContrat", True) = "" Then
                    SBOapp.MessageBox("Veuillez sélectionner un contrat à renouveller")
                    Exit Sub
                End If
            End If

            If SBOforms.Item(pFormUID).PaneLevel = 4 Then
                ' The mandate number is required only when a RIB is filled in, so an empty RIB
                ' lets pane 4 pass this check.
                If SBOTools.GetValDataSource(pFormUID, "RIB", True) <> "" Then
                    If SBOTools.GetValDataSource(pFormUID, "RUM", True) = "" Then
                        SBOapp.MessageBox("Veuillez saisir le numéro de mandat.")
                        Exit Sub
                    End If
                End If
            End If

            'Si l'écran courant est le 4ème, les champs obligatoires doivent être remplis pour passer à l'écran suivant
            If SBOforms.Item(pFormUID).PaneLevel = 4 Then
                ' The RUM check runs first, so a missing mandate number is reported before
                ' frmAssistantRenouvellement_VerifTab4 is called.
                If frmAssistantRenouvellement_VerifTab4(pFormUID) = False Then
                    Exit Sub
                End If
            End If

            If SBOforms.Item(pFormUID).PaneLevel = 2 Then
                'Si on vient du 2eme ecran on va sur le quatrieme
                If SBOforms.Item(pFormUID).TypeEx <> "IXVINOR_FAssREND" Then
                    ' Forms other than IXVINOR_FAssREND skip pane 3 and go from pane 2 straight to
                    ' pane 4. The back button at pane 4 mirrors this with a step of 2, so the two
                    ' must change together.
                    SBOforms.Item(pFormUID).PaneLevel = SBOforms.Item(pFormUID).PaneLevel + 2
                Else
                    frmAssistantRenouvellement_LoadTab3(pFormUID)
                End If


            Else
                'Si l'écran courant est le 3ème, les champs obligatoires doivent être remplis pour passer à l'écran suivant
                If SBOforms.Item(pFormUID).TypeEx <> "IXVINOR_FAssREND" OrElse SBOforms.Item(pFormUID).PaneLevel <> 3 OrElse frmAssistantRenouvellement_VerifTab3(pFormUID) Then
                    ' OrElse stops at the first true test, so frmAssistantRenouvellement_VerifTab3
                    ' runs only for an IXVINOR_FAssREND form at pane 3, and only a false result
                    ' there blocks the increment.
                    SBOforms.Item(pFormUID).PaneLevel = SBOforms.Item(pFormUID).PaneLevel + 1
                End If
            End If

            ' Back is enabled whenever this point is reached, even when the pane 3 check left the
            ' form where it was.
            CType(SBOforms.Item(pFormUID).Items, SAPbouiCOM.Items).Item("bPrecedent").Enabled = True

            'Rempli la matrice avec les contrats de vente et grise les élts déjà sélectionnés (sélect = 0)
            Select Case SBOforms.Item(pFormUID).PaneLevel
                ' The loader is chosen by the pane just reached, not the pane left; panes 1 and 3
                ' have no loader in this block.
                Case 2
                    'MODIF 4.1 Integration Multi Pays
                    frmAssistantRenouvellement_LoadTab2(pFormUID, True)
                    'FIN MODIF 4.1 Integration Multi Pays
                Case 4
                    ' The previous contract is loaded before the pane 4 data.
                    frmAssistantRenouvellement_LoadOldContrat(pFormUID)
                    frmAssistantRenouvellement_LoadTab4(pFormUID)
                Case 5
                    frmAssistantRenouvellement_LoadTab5(pFormUID)
            End Select

            ' Once the last pane is reached the caption becomes Terminer, so the next click takes
            ' the confirmation branch; the back handler sets it back to Suivant.
            If SBOforms.Item(pFormUID).PaneLevel = frmAssistantRenouvellement_NbEcran Then
                CType(CType(SBOforms.Item(pFormUID).Items, SAPbouiCOM.Items).Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If

        Else
            ' This runs before the question is asked, so it happens even if the user then answers
            ' Non.
            Call ShowContratsConditionsSpecifics(CType(SBOforms.Item(pFormUID).Items, SAPbouiCOM.Items).Item("tCardCode").Specific.Value)

            ' The opening text depends on the selection type code L, E or C; any other code gets a
            ' generic opening without the contract number.
            Select Case CType(CType(SBOforms.Item(pFormUID).Items, SAPbouiCOM.Items).Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value
                Case "L"
                    stMsg = "Confirmez-vous le renouvellement du contrat numéro " & SBOTools.GetValDataSource(pFormUID, "NumContrat", True) & " a partir du(des) BL "
                Case "E"
                    stMsg = "Confirmez-vous le renouvellement du contrat numéro " & SBOTools.GetValDataSource(pFormUID, "NumContrat", True) & " a partir du(des) numéro de série "
                Case "C"
                    stMsg = "Confirmez-vous le renouvellement du contrat numéro " & SBOTools.GetValDataSource(pFormUID, "NumContrat", True) & " a partir du contrat n°"
                Case Else
                    stMsg = "Confirmez-vous le renouvellement du(des) numéro(s) "
            End Select

            With CType(SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)
                Dim oSelectedRows As SAPbouiCOM.SelectedRows = .Rows.SelectedRows
                For IDX As Integer = 0 To .Rows.SelectedRows.Count - 1
                    ' Column 1 of each selected gSelection row is appended in row order with a ",
                    ' " separator; for rows A and B the text ends "A, B, " before the trim below.
                    stMsg = stMsg & .DataTable.GetValue(1, oSelectedRows.Item(IDX, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString & ", "
                Next IDX
            End With

            ' With no selected rows nothing is trimmed, and " ?" follows the opening text
            ' directly.
            If stMsg.EndsWith(", ") Then stMsg = stMsg.Substring(0, stMsg.Length - 2)
            stMsg &= " ?"
            ' MessageBox returns the 1-based index of the clicked button, so only 1 (Oui) starts
            ' the validation.
            reponse = SBOapp.MessageBox(stMsg, , "Oui", "Non")
            If reponse = 1 Then
                Call frmAssistantRenouvellement_Validation(pFormUID)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Opens frmChantiers for the customer held in the Client data source; any exception is shown
    ''' on the status bar with its stack trace and is not raised again.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_bCreer_Click(ByVal pFormUID As String)
        Try
            Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            If Not String.IsNullOrEmpty(CType(SBOforms.Item(pFormUID).DataSources, SAPbouiCOM.DataSources).UserDataSources.Item("Client").ValueEx) Then
                frmChantiers.frmChantiers_Load(pFormUID, CType(SBOforms.Item(pFormUID).DataSources, SAPbouiCOM.DataSources).UserDataSources.Item("Client").ValueEx)
            Else

                SBOapp.MessageBox("Veuillez d'abord sélectionner un client")
            End If

        Catch ex As Exception
            Call SBOTools.StatusBarSetText("LocaOne : frmAssistantRenouvellement_bCreer_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub
    ''' <summary>
    ''' The back step is 2 only for forms other than IXVINOR_FAssREND at pane 4, and 1 in every
    ''' other case.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_bPrecedent_Click(ByVal pFormUID As String)
        If SBOforms.Item(pFormUID).PaneLevel > 1 Then
            If SBOforms.Item(pFormUID).TypeEx <> "IXVINOR_FAssREND" AndAlso SBOforms.Item(pFormUID).PaneLevel = 4 Then
                SBOforms.Item(pFormUID).PaneLevel = SBOforms.Item(pFormUID).PaneLevel - 2
            Else
                SBOforms.Item(pFormUID).PaneLevel = SBOforms.Item(pFormUID).PaneLevel - 1
            End If

            ' After a back step the form is no longer on the last pane, so the forward button gets
            ' its Suivant caption again.
            CType(CType(SBOforms.Item(pFormUID).Items, SAPbouiCOM.Items).Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Suivant"
            If SBOforms.Item(pFormUID).PaneLevel <= 1 Then CType(SBOforms.Item(pFormUID).Items, SAPbouiCOM.Items).Item("bPrecedent").Enabled = False
        Else
            ' At pane 1 the click only disables the button again.
            CType(SBOforms.Item(pFormUID).Items, SAPbouiCOM.Items).Item("bPrecedent").Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Compares the chosen Souche with the U_IXVINOR_Souche field of the selected contract template
    ''' and asks the user to confirm if they differ; the handler returns at once while
    ''' frmAssistantRenouvellement_EnCoursSelectModele is true.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_cSouche_ComboSelect(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        If frmAssistantRenouvellement_EnCoursSelectModele Then
            Exit Sub
        End If

        Dim SBOcontratTemplates As SAPbobsCOM.ContractTemplates
        SBOcontratTemplates = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContractTemplates)
        Dim cbSouche As SAPbouiCOM.ComboBox = CType(SBOforms.Item(pFormUID).Items, SAPbouiCOM.Items).Item("cSouche").Specific
        Dim cbModel As SAPbouiCOM.ComboBox = CType(SBOforms.Item(pFormUID).Items, SAPbouiCOM.Items).Item("cModeleCon").Specific
        Dim sSouche As String
        Dim sSoucheModel As String

        ' Both values are trimmed, so surrounding spaces do not count as a difference.
        sSoucheModel = cbSouche.Selected.Value.Trim
        ' AndAlso means GetByKey runs only when a model is selected; with no model, or a template
        ' key that is not found, the else branch clears Souche.
        If cbModel.Selected IsNot Nothing AndAlso SBOcontratTemplates.GetByKey(cbModel.Selected.Value) Then
            sSouche = SBOcontratTemplates.UserFields.Fields.Item("U_IXVINOR_Souche").Value.ToString().Trim

            If Not sSouche.Equals(sSoucheModel) Then
                Dim reponse As Integer
                reponse = SBOapp.MessageBox("Vous avez sélectionné une souche différente de celle du modèle de contrat. Confirmer?", 0, "Oui", "Non")

                ' Answer 2 (Non) puts the template's value back: if the template has "A" and the
                ' user picked "B", Souche returns to "A"; Oui keeps "B".
                If reponse = 2 Then
                    CType(SBOforms.Item(pFormUID).DataSources, SAPbouiCOM.DataSources).UserDataSources.Item("Souche").Value = sSouche
                End If
            End If
        Else
            SBOapp.MessageBox("Vous n'avez pas sélectionné de modèle de contrat.")
            CType(SBOforms.Item(pFormUID).DataSources, SAPbouiCOM.DataSources).UserDataSources.Item("Souche").Value = ""
        End If

    End Sub

End Module
