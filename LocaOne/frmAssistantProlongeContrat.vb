' Drives a two-pane wizard that extends a service contract's end date in three variants, chosen by
' the form's TypeEx: IXVINOR_FAssPRL, IXVINOR_FAssPRLE and IXVINOR_FAssPRLC. ItemEvent routes grid
' clicks and the Suivant/Precedent buttons. LoadSelect fills the gSelection grid with the query
' for the variant, and gSelection_ItemPressed reacts to a row choice by loading equipment cards,
' the proposed end date, contract info and billing frequency. On the last pane, bSuivant_Click
' asks for confirmation and calls Validation for the first two variants or ValidationCD for the C
' variant. Validation checks the selection, can split the contract through ScindeContrat, and
' updates the contract, event log, quotations and frequency inside one transaction, recording the
' operation for undo; ValidationCD updates only the contract and event log and can prefill a
' delivery document.
Imports LorriNo
Imports ObsaTix.Objets

Module frmAssistantProlongeContrat
    Public IXVINOR_FAssPRL_Count As Integer
    Public frmAssistantProlongeContrat_NumDoc As String
    Public frmAssistantProlongeContrat_CardCode As String
    Public frmAssistantProlongeContrat_TypeDocSource As String
    ''' <summary>
    ''' Receives the operation number returned by the undo object's Save in Validation; that number
    ''' is then passed to UpdateActivity and to the amendment screen.
    ''' </summary>
    Public frmAssistantProlongeContrat_NumOp As Integer
    ''' <summary>
    ''' Number of wizard panes. bSuivant_Click moves from pane 1 to 2 and treats reaching this value
    ''' as the last screen, where the button caption becomes Terminer and the next click runs
    ''' validation.
    ''' </summary>
    Public frmAssistantProlongeContrat_NbEcran As Integer = 2


    ''' <summary>
    ''' The code relies on column order in all three queries: column 0 is the contract ID and column
    ''' 1 the customer code, while "Au" is read by name. Each query keeps active contracts with
    ''' SrvcType 'R' and CntrcType 'S', and drops any contract that has a card with
    ''' U_IXVINOR_DmdRestitu set to 'Y'.
    ''' </summary>
    Public frmAssistantProlongeContrat_ReqSqlLD As String = "SELECT " & _
                                        "ContractID AS 'Contrat', " & _
                                        "CstmrCode as 'Code Client', " & _
                                        "CstmrName as 'Nom Client', " & _
                                        "CntctCode as 'Contact', " & _
                                        "Descriptio as 'Description', " & _
                                        "StartDate as 'Du', " & _
                                        "EndDate as 'Au' " & _
                                        "FROM OCTR WHERE SrvcType='R' AND Status='A' and OCTR.U_TypeLoc='L' and OCTR.CntrcType='S' and OCTR.ContractID NOT IN (SELECT ContractID FROM CTR1 INNER JOIN OINS ON OINS.InsID=CTR1.InsID WHERE ISNULL(OINS.U_IXVINOR_DmdRestitu,'')='Y')"

    ''' <summary>
    ''' Used for IXVINOR_FAssPRLC forms. It has the same columns and filters as the LD query, except
    ''' that U_TypeLoc must be 'C' or 'P' instead of 'L'. Rows chosen from this list are validated
    ''' by ValidationCD.
    ''' </summary>
    Public frmAssistantProlongeContrat_ReqSqlCD As String = "SELECT " & _
                                       "ContractID AS 'Contrat', " & _
                                       "CstmrCode as 'Code Client', " & _
                                       "CstmrName as 'Nom Client', " & _
                                       "CntctCode as 'Contact', " & _
                                       "Descriptio as 'Description', " & _
                                       "StartDate as 'Du', " & _
                                       "EndDate as 'Au' " & _
                                       "FROM OCTR WHERE SrvcType='R' AND Status='A' and OCTR.CntrcType='S' and OCTR.ContractID NOT IN (SELECT ContractID FROM CTR1 INNER JOIN OINS ON OINS.InsID=CTR1.InsID WHERE ISNULL(OINS.U_IXVINOR_DmdRestitu,'')='Y') and (U_TypeLoc='C' OR U_TypeLoc='P')"

    ''' <summary>
    ''' Used for IXVINOR_FAssPRLE forms. It keeps contracts whose U_TypeLoc is 'A', 'E', empty or
    ''' NULL, so contracts without a type appear in this list and in neither of the other two.
    ''' </summary>
    Public frmAssistantProlongeContrat_ReqSqlCE As String = "SELECT " & _
                                                        "ContractID AS 'Contrat', " & _
                                                        "CstmrCode as 'Code Client', " & _
                                                        "CstmrName as 'Nom Client', " & _
                                                        "CntctCode as 'Contact', " & _
                                                        "Descriptio as 'Description', " & _
                                                        "StartDate as 'Du', " & _
                                                        "EndDate as 'Au' " & _
                                                        "FROM OCTR WHERE SrvcType='R' AND Status='A' and (OCTR.U_TypeLoc='A' OR OCTR.U_TypeLoc='E' OR OCTR.U_TypeLoc='' OR OCTR.U_TypeLoc IS NULL) and OCTR.CntrcType='S' and OCTR.ContractID NOT IN (SELECT ContractID FROM CTR1 INNER JOIN OINS ON OINS.InsID=CTR1.InsID WHERE ISNULL(OINS.U_IXVINOR_DmdRestitu,'')='Y')"

    ' Permet la gestion des événéments du Formulaire
    Public Sub frmAssistantProlongeContrat_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        ' Dispatches UI events by event type, then by item UID. pBubbleEvent is never assigned
        ' here, so the platform's default handling always continues after these calls.
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                ' Sélection dans une liste déroulante
                Select Case pEvent.ItemUID
                End Select
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                ' Gestion du clic sur un item
                Select Case pEvent.ItemUID
                    ' A press on the contract grid goes to the selection handler. That handler
                    ' also treats a header press (Row -1) as a filter request.
                    Case "gSelection"
                        Call frmAssistantProlongeContrat_gSelection_ItemPressed(pFormUID, pEvent)
                    Case "bSuivant"
                        Call frmAssistantProlongeContrat_bSuivant_Click(pFormUID)
                    Case "bPrecedent"
                        Call frmAssistantProlongeContrat_bPrecedent_Click(pFormUID)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Select Case pEvent.ItemUID
                    Case "bfiltrer"
                        ' The filter button passes Nothing as the column, whereas a header click
                        ' in the grid passes the clicked column UID.
                        Call frmAssistantProlongeContrat_bFiltre_Click(pFormUID, Nothing)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                Select Case pEvent.ItemUID
                    Case "gSelection"
                        ' A double-click on a contract row acts like the Suivant button, but only
                        ' while that button is enabled, that is, after the selection handler has
                        ' enabled it.
                        If SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled Then
                            frmAssistantProlongeContrat_bSuivant_Click(pFormUID)
                        End If
                End Select
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Form settings are saved under the LocaOne key when the form closes.
                Call SBOTools.FormSaveSettings("LocaOne", pFormUID, True, False)
        End Select
    End Sub

    Public Sub frmAssistantProlongeContrat_LoadSelect(ByVal pFormUID As String)
        Try
            ' The form type picks one of the three contract queries, and an unknown TypeEx leaves
            ' the grid untouched. ExecuteQuery replaces the grid's DataTable contents, so calling
            ' this again reloads the list.
            Select Case SBOforms.Item(pFormUID).TypeEx
                Case "IXVINOR_FAssPRL"
                    CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(frmAssistantProlongeContrat_ReqSqlLD)
                Case "IXVINOR_FAssPRLE"
                    CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(frmAssistantProlongeContrat_ReqSqlCE)
                Case "IXVINOR_FAssPRLC"
                    CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(frmAssistantProlongeContrat_ReqSqlCD)
            End Select
        Catch excep As Exception
            ' Failures are only shown on the status bar, with the stack trace; nothing is rethrown
            ' to the caller.
            SBOTools.SetStatusBarMessage("LocaOne : " & excep.Message & " (Stacktrace=" & excep.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    Public Sub frmAssistantProlongeContrat_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        ' Reacts to a press on the contract grid. A header press triggers the filter and a row
        ' press selects that single row. The wizard state (Suivant button, proposed date, FE grid,
        ' info panel, billing frequency) is then rebuilt from whatever row is selected.
        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)

        Try
            Dim sboGrid As SAPbouiCOM.Grid
            Dim RS As SAPbobsCOM.Recordset
            ' This recordset is used only for the billing-frequency lookup further down.
            RS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            sboGrid = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific

            'gestion du clic sur le header
            If pEvent.ColUID <> "RowsHeader" Then
                ' Presses on the row-header column skip both branches. Otherwise, Row -1 means the
                ' column header was pressed, and its UID is handed to the filter.
                If pEvent.Row = -1 Then
                    frmAssistantProlongeContrat_bFiltre_Click(pFormUID, pEvent.ColUID)
                Else
                    ' Selection is forced to a single row by clearing before adding, so later code
                    ' can read SelectedRows item 0 as the chosen contract. Column 1 (customer
                    ' code) feeds the specific-conditions display.
                    sboGrid.Rows.SelectedRows.Clear()
                    sboGrid.Rows.SelectedRows.Add(pEvent.Row)
                    'Affichage des conditions spécifiques
                    ShowContratsConditionsSpecifics(sboGrid.DataTable.GetValue(1, pEvent.Row))
                End If
            End If

            ' Est-ce qu'il y a au moins une ligne de selectionnée
            If sboGrid.Rows.SelectedRows.Count > 0 Then
                ' Any selection enables Suivant. The FE grid load is skipped for the C variant,
                ' whose validation works on the whole contract without choosing equipment cards.
                oForm.Items.Item("bSuivant").Enabled = True
                'Alimentation de la date par la date de fin du contrat
                If oForm.TypeEx <> "IXVINOR_FAssPRLC" Then
                    Call frmAssistantProlongeContrat_LoadFE(pFormUID)
                End If
                ' The proposed end date defaults to the current end date (column Au) of the
                ' pressed row and is stored as ddMMyyyy text. GetDataTableRowIndex maps the grid
                ' row to the DataTable row so that a sorted grid still reads the right record.
                oForm.DataSources.UserDataSources.Item("Date").Value = Format(sboGrid.DataTable.GetValue("Au", sboGrid.GetDataTableRowIndex(pEvent.Row)), "ddMMyyyy")
            Else
                ' With nothing selected, the wizard cannot advance.
                oForm.Items.Item("bSuivant").Enabled = False
            End If

            'Affichage de la périodicité de facturation du contrat
            Dim sboGridFE As SAPbouiCOM.Grid
            Dim oSelectedRowsFE As SAPbouiCOM.SelectedRows
            Dim sboUi As SAPbouiCOM.EditText
            ' The gSelection grid is read again here. Item 0 in row order is the selected
            ' contract, and its ID in column 0 drives both the info text and the frequency lookup.
            sboGridFE = oForm.Items.Item("gSelection").Specific
            oSelectedRowsFE = sboGridFE.Rows.SelectedRows
            sboUi = SBOApp.Forms.Item(pFormUID).Items.Item("tInfos").Specific
            If oSelectedRowsFE.Count <> 0 Then
                sboUi.Value = GetInfosContrat(sboGridFE.DataTable.GetValue(0, oSelectedRowsFE.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))
                ' The billing frequency read from [@IXVINOR_ContratService] is keyed by contract
                ' ID and is shown only on non-C forms.
                If oForm.TypeEx <> "IXVINOR_FAssPRLC" Then
                    RS.DoQuery("select * from [@IXVINOR_ContratService] where code='" & StrClean(sboGridFE.DataTable.GetValue(0, oSelectedRowsFE.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString) & "'")
                    ' When no matching row exists in the frequency table, the combo and the
                    ' quantity keep their previous values.
                    If Not RS.EoF Then
                        ' U_FrequUnite is matched against combo values, not descriptions.
                        ' U_FrequQte goes into the FreqQte user data source, which Validation
                        ' later compares against the stored value.
                        CType(SBOforms.Item(pFormUID).Items.Item("cFrequUnit").Specific, SAPbouiCOM.ComboBox).Select(RS.Fields.Item("U_FrequUnite").Value, SAPbouiCOM.BoSearchKey.psk_ByValue)
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("FreqQte").Value = RS.Fields.Item("U_FrequQte").Value
                    End If
                End If
                SBOApp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = True
            Else
                sboUi.Value = String.Empty
                ' Focus is moved to numserie first, so that tInfos is not the focused item when it
                ' is hidden.
                SBOApp.Forms.Item(pFormUID).Items.Item("numserie").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                SBOApp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = False
            End If
        Catch excep As Exception
            ' Errors are reported on the status bar, and the form keeps whatever state was reached
            ' before the failure.
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantProlongeContrat_gSelection_ItemPressed : " & excep.Message & " (Stacktrace=" & excep.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' Advances the wizard one pane at a time; on the last pane it asks for confirmation and runs
    ''' the validation that matches the form type. With NbEcran = 2: a click on pane 1 moves to pane
    ''' 2 and sets the caption to Terminer, and a click on pane 2 shows the Oui/Non box.
    ''' </summary>
    Public Sub frmAssistantProlongeContrat_bSuivant_Click(ByVal pFormUID As String)
        Dim Reponse As Integer
        Dim Message As String
        Dim SboGrid As SAPbouiCOM.Grid
        Dim oSelectedRows As SAPbouiCOM.SelectedRows

        ' Any forward move, including the final one, makes Precedent available.
        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True


        'Si ce n'est pas le dernier écran, on passe à l'écran suivant
        If SBOforms.Item(pFormUID).PaneLevel < frmAssistantProlongeContrat_NbEcran Then
            SBOforms.Item(pFormUID).PaneLevel = SBOforms.Item(pFormUID).PaneLevel + 1
            If SBOforms.Item(pFormUID).PaneLevel = frmAssistantProlongeContrat_NbEcran Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If
        Else
            'Sinon, demander confirmation avant de lancer la prolongation
            Message = "Confirmez-vous la prolongation du contrat "
            ' The confirmation text quotes the contract ID from column 0 of the first selected
            ' row. A row is selected whenever Suivant has been enabled by the selection handler.
            SboGrid = SBOApp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            oSelectedRows = SboGrid.Rows.SelectedRows
            Message = Message & "n°" & SboGrid.DataTable.GetValue(0, oSelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString & " ?"
            Reponse = SBOApp.MessageBox(Message, 1, "Oui", "Non")

            ' MessageBox returns the 1-based index of the pressed button, so 1 means Oui. Non does
            ' nothing and leaves the wizard on the last pane.
            If Reponse = 1 Then
                If SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssPRLC" Then
                    Call frmAssistantProlongeContrat_ValidationCD(pFormUID)
                Else
                    Call frmAssistantProlongeContrat_Validation(pFormUID)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Steps back one pane and resets the Suivant caption, since it reads Terminer only on the last
    ''' pane. Precedent is disabled once pane 1 is reached; a click while already on pane 1 just
    ''' keeps it disabled.
    ''' </summary>
    Public Sub frmAssistantProlongeContrat_bPrecedent_Click(ByVal pFormUID As String)


        'Si ce n'est pas le premier écran, on retourne à l'écran précédent
        If SBOforms.Item(pFormUID).PaneLevel > 1 Then

            SBOforms.Item(pFormUID).PaneLevel = SBOforms.Item(pFormUID).PaneLevel - 1

            CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Suivant"

            If SBOforms.Item(pFormUID).PaneLevel <= 1 Then
                SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
            End If
        Else
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Performs the extension for the L and E variants. It first checks the FE selection, the date,
    ''' service calls and engagement/motif consistency. Then, in one transaction, it splits the
    ''' contract when only some cards are selected, writes the motif to the cards, moves the
    ''' contract and line end dates, logs an event, adjusts quotations and frequency, and saves an
    ''' undo record. After the commit it updates the model quotation, opens quotations needing
    ''' manual edits, offers the amendment and corrects service-contract keys.
    ''' </summary>
    Public Sub frmAssistantProlongeContrat_Validation(ByVal pFormUID As String)
        Dim CS As SAPbobsCOM.ServiceContracts 'Contrat d'origine à prolonger
        Dim DateFinAnnulation As DateTime
        Dim SQLCR As String = "" 'Script SQL d'insertion des événements dans IXVINOR_LOCAONE_EVTCS
        Dim myError, InsIDFE As Integer
        Dim commErreur As String = ""
        Dim NewContractID, NewContractPartielID As String
        Dim Err As Integer 'Code erreur retourné par la collection des erreurs SAP
        ' Collects quotation forms opened for manual update; the collection is handed to
        ' frmSelectionModeleContrat so the amendment step knows about them.
        Dim FrmDevToUpdate As New Collection

        Dim DevisOldContrat As String 'Devis généré par la Prolongation du contrat d'origine
        Dim DevisOldContratDocEntry As String 'DocEntry du devis généré par la Prolongation du contrat d'origine (pour calculer plus tard le nouveau DocNum)
        Dim DevisNewContratDocEntry As String 'DocEntry du devis généré par la Prolongation du nouveau contrat (pour calculer plus tard le nouveau DocNum)

        'Objets propres à chaque type d'opération de Prolongation de Contrat
        Dim AnnulationProlonge As Object
        Dim TypeContrat As String
        ' The late-bound AnnulationProlonge records everything the operation touches (contracts,
        ' cards, old end date, old quotation, old frequency) for undo. L forms use
        ' clsAnnulProlongationLD, and any other TypeEx reaching this method uses
        ' clsAnnulProlongationCE.
        If SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssPRL" Then
            AnnulationProlonge = New clsAnnulProlongationLD
            TypeContrat = "de location"
        Else
            AnnulationProlonge = New clsAnnulProlongationCE
            TypeContrat = "d'entretien"
        End If
        Dim TypeProlongation As String

        Try
            SBOTools.AddLog("ProlongeContrat_Validation : Début", 3)

            CS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            Dim oRec As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
            Dim oItems As SAPbouiCOM.Items = oForm.Items
            Dim sboGrid As SAPbouiCOM.Grid = oItems.Item("gSelection").Specific
            Dim sboGridFE As SAPbouiCOM.Grid = oItems.Item("gSelFE").Specific

            'Contrôle de pré-requis avant la prolongation du contrat
            ' Récupération des numéros sélectionnés
            If sboGridFE.Rows.SelectedRows.Count < 1 Then
                ' At least one equipment card must be selected in gSelFE. This check and the
                ' following ones run before any transaction starts, so leaving with Exit Sub needs
                ' no rollback.
                SBOTools.AddLog("ProlongeContrat_Validation : Pas de FE sélectionnées, Abandon de la prolongation", 4)
                SBOApp.MessageBox("Veuillez sélectionner au moins une fiche équipement à prolonger", 1, "Ok")
                Exit Sub
            End If
            '---Date renseignée
            If SBOTools.GetValEditText(pFormUID, "Date") = "" Then
                SBOTools.AddLog("ProlongeContrat_Validation : Date d'opération non valide", 4)
                SBOApp.MessageBox("Veuillez renseigner la date de l'opération", 1, "Ok")
                Exit Sub
            End If

            ' The contract ID comes from column 0 of the first selected row in selection order,
            ' mapped through GetDataTableRowIndex so that grid sorting does not shift it. Despite
            ' its name, NewContractID holds the original contract being extended.
            NewContractID = sboGrid.DataTable.GetValue(0, sboGrid.GetDataTableRowIndex(sboGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))
            AnnulationProlonge.ContractID = NewContractID
            'si le contrat existe
            If CS.GetByKey(CInt(NewContractID)) Then
                'Si la date de fin du contrat est inférieure à la date du jour, demander confirmation
                If CS.EndDate > SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "Date")) Then
                    Dim confirm As Integer
                    ' Confirmation is requested when the contract's current EndDate is later than
                    ' the entered date, that is, when the operation would bring the end date
                    ' forward. Any answer other than Oui aborts.
                    confirm = SBOApp.MessageBox("La nouvelle date de fin de contrat est inférieure à la date actuelle. Etes-vous sûr?", 1, "Oui", "Non")
                    If confirm <> 1 Then Exit Sub
                End If

                ' An existing service call on the contract blocks the operation before anything is
                ' written.
                If checkServicesCallsOnCS(NewContractID.ToString) Then
                    SBOTools.AddLog("ProlongeContrat_Validation : Validation impossible, un appel de service existe sur ce contrat (" & NewContractID.ToString & ")", 4)
                    SBOApp.MessageBox("Validation impossible, un appel de service existe sur ce contrat", 1, "Ok")
                    Exit Sub
                End If

                '--- Avant d'annuler le contrat vérifier que toutes les FE ont le même motif de prolongation (ou pas de motif)
                TypeProlongation = CStr(oForm.Items.Item("cMotif").Specific.Value)
                ' Builds a comma-separated InsID list from the selected FE rows for an IN clause.
                ' For example, selected cards 12 and 15 give '12, 15, ', which is trimmed to '12,
                ' 15'. The list is never empty here, because at least one card is selected.
                Dim strInsID As String
                Dim strDealenCours As String
                strInsID = ""
                strDealenCours = ""
                For i As Integer = 0 To sboGridFE.Rows.Count - 1
                    If sboGridFE.Rows.IsSelected(i) = True Then
                        strInsID &= sboGridFE.DataTable.GetValue(0, i).ToString & ", "
                    End If
                Next
                If strInsID.EndsWith(", ") = True Then
                    strInsID = strInsID.Substring(0, strInsID.Length - 2)
                End If
                SBOTools.AddLog("ProlongeContrat_Validation : Vérification engagements FE " & strInsID, 4)

                ' DISTINCT over U_IXVINOR_DEAL returns one row per different engagement among the
                ' selected cards, with NULL forming its own row. More than one row therefore means
                ' the cards have mixed engagements.
                oRec.DoQuery("SELECT DISTINCT(U_IXVINOR_DEAL) FROM OINS WHERE InsID IN (" & strInsID & ")")
                If oRec.RecordCount > 1 Then
                    SBOTools.AddLog("ProlongeContrat_Validation : Des FE ont des engagements différents.", 4)
                    SBOApp.MessageBox("Des FE ont des engagements différents. Les FE doivent avoir toutes le même engagement (ou pas d'engagement)", 1, "Ok")
                    Exit Sub
                ElseIf oRec.RecordCount > 0 Then
                    ' A single engagement value becomes the value the motif must match.
                    strDealenCours = oRec.Fields.Item(0).Value

                End If
                ' The motif must equal the engagement whenever either side is set. Engagement
                ' DEAL36 with motif DEAL36 passes. Engagement DEAL36 with an empty motif aborts,
                ' as does no engagement with a motif starting with DEAL. No engagement with a
                ' non-DEAL motif passes.
                If strDealenCours <> "" Or TypeProlongation.StartsWith("DEAL") Then
                    If strDealenCours <> TypeProlongation Then
                        SBOTools.AddLog("ProlongeContrat_Validation : Engagement FE différent du motif de prolongation", 4)
                        SBOApp.MessageBox("Le motif de prolongation " & TypeProlongation & " ne correspond pas à l'engagement FE " & strDealenCours, 1, "Ok")
                        Exit Sub
                    End If
                End If

                '-- cloture activity
                AnnulationProlonge.AddElements(NewContractID, clsAnnulation.enTypeElement.ContratDeService)

                '-- recuperation des FE
                oRec.DoQuery("select ContractID, InsID from CTR1 where INSID in(select Insid from CTR1 where ContractID=" & NewContractID.ToString & ")")
                ' The query returns every contract line whose card also appears on this contract,
                ' so other contracts sharing those cards are recorded too. Each row registers both
                ' its contract and its card with the undo object.
                While oRec.EoF = False
                    AnnulationProlonge.AddElements(oRec.Fields.Item(0).Value.ToString, clsAnnulation.enTypeElement.ContratDeService)
                    AnnulationProlonge.AddElements(oRec.Fields.Item(1).Value.ToString, clsAnnulation.enTypeElement.FicheEquipement)
                    oRec.MoveNext()
                End While

                '######## Début traînement FE et CS
                'Début de la transaction au niveau SAP
                SBOTools.StartTransaction()

                '-- Scindage du contrat de service
                If sboGridFE.Rows.Count <> sboGridFE.Rows.SelectedRows.Count Then
                    ' When fewer cards are selected than listed, the selected ones are split off
                    ' into a new contract and only that contract is extended. For example, 3 cards
                    ' with 2 selected cause a split, while 3 of 3 keeps the original contract.
                    ' Everything from StartTransaction to the commit below is one transaction, and
                    ' each failure path rolls it back.
                    NewContractPartielID = frmAssistantProlongeContrat_ScindeContrat(pFormUID)
                    AnnulationProlonge.NewContractID = NewContractPartielID
                Else
                    NewContractPartielID = NewContractID
                End If

                ' ScindeContrat signals failure with an empty string, which aborts the operation
                ' and rolls back the split.
                If NewContractPartielID = "" Then
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    SBOTools.AddLog("ProlongeContrat_Validation : Rollback effectué", 3)
                    Exit Sub '~~~~~~~~~>
                End If

                ' The contract that will actually be extended is recorded as well; in the full
                ' case this is the same ID added earlier.
                AnnulationProlonge.AddElements(NewContractPartielID, clsAnnulation.enTypeElement.ContratDeService)

                If NewContractID <> NewContractPartielID Then
                    SBOTools.AddLog("ProlongeContrat_Validation : Prolongation partielle du contrat " & NewContractID & ". Nouveau Contrat : " & NewContractPartielID, 4)
                End If

                '-- Intégration saisie du motif de prolongation aux FE
                If TypeProlongation <> "" Then
                    ' Each selected card gets the motif in U_IXVINOR_MotifPrl. A card that cannot
                    ' be loaded or updated throws, which sends control to the Catch, where the
                    ' transaction is rolled back. An empty motif skips this step.
                    SBOTools.AddLog("ProlongeContrat_Validation : Mise à jour des FE pour indiquer le motif de prolongation (" & TypeProlongation & ").", 4)
                    For i As Integer = 0 To sboGridFE.Rows.Count - 1
                        If sboGridFE.Rows.IsSelected(i) = True Then
                            SBOTools.AddLog("ProlongeContrat_Validation : Mise à jour de la FE " & (sboGridFE.DataTable.GetValue(0, i)).ToString & " (Motif prolongation=" & TypeProlongation & ")", 5)
                            Dim FE As SAPbobsCOM.CustomerEquipmentCards
                            FE = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
                            InsIDFE = sboGridFE.DataTable.GetValue(0, i)
                            If FE.GetByKey(InsIDFE) Then
                                FE.UserFields.Fields.Item("U_IXVINOR_MotifPrl").Value = TypeProlongation
                            Else
                                Throw New System.Exception("La modification de la fiche équipement " & InsIDFE.ToString & " a échouée : Impossible d'accéder à la FE : " & SBOcomp.GetLastErrorDescription)
                            End If
                            If FE.Update <> 0 Then
                                Throw New System.Exception("La modification de la fiche équipement " & InsIDFE.ToString & " a échouée : " & SBOcomp.GetLastErrorDescription)
                            End If
                            ' The COM card object is released on each iteration, because a new one
                            ' is created for every selected row.
                            Runtime.InteropServices.Marshal.ReleaseComObject(FE)
                            FE = Nothing
                        End If
                    Next
                End If ' FIN Intégration saisie du motif de prolongation aux FE

                '-- Mise à jour du contrat d'origine (ou à défaut du contrat issu de la scission si prolongation partielle) 
                SBOTools.AddLog("ProlongeContrat_Validation : Mise à jour du contrat " & TypeContrat, 4)
                ' CS is reloaded with the contract to extend, which is the split-off contract in
                ' the partial case; the earlier GetByKey loaded the original contract.
                If CS.GetByKey(CType(NewContractPartielID, Integer)) = False Then
                    SBOTools.SetStatusBarMessage("LocaOne : frmAssistantProlongeContrat_Validation : Impossible d'accéder au contrat de service numéro " & NewContractID.ToString, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    SBOTools.AddLog("ProlongeContrat_Validation : Rollback effectué", 3)
                    Exit Sub
                End If
                '-- récupère la date de fin avant que le nouveau ne s'applique
                DateFinAnnulation = CS.EndDate

                ' The undo record keeps the previous end date and the U_IXVINOR_SUIVIREN value so
                ' both can be restored; SUIVIREN is then set to '-'.
                AnnulationProlonge.DatedeFin = DateFinAnnulation
                AnnulationProlonge.AncienSuiviRen = CS.UserFields.Fields.Item("U_IXVINOR_SUIVIREN").Value
                ' The header EndDate and the U_IXVINOR_FINCTR user field both take the date
                ' entered on the form, converted through DStr2Date.
                CS.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "Date"))
                CS.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "Date"))
                CS.UserFields.Fields.Item("U_IXVINOR_SUIVIREN").Value = "-"
                'Modification des dates de fin individuelles dans les lignes d'articles
                For i As Integer = 0 To CS.Lines.Count - 1
                    ' Every contract line gets the same end date as the header.
                    CS.Lines.SetCurrentLine(i)
                    CS.Lines.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "Date"))
                Next

                'Modification du contrat séléctionné pour la prolongation
                myError = CS.Update()
                ' A failed Update reports the error code and text, then rolls back everything done
                ' since StartTransaction, including the split and the card updates, and stops.
                If (myError <> 0) Then
                    SBOcomp.GetLastError(Err, commErreur)
                    SBOTools.SetStatusBarMessage("LocaOne : Impossible de prolonger le contrat de service " & TypeContrat & " ! Err#" & Err.ToString & ":" & commErreur, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    SBOTools.AddLog("ProlongeContrat_Validation : Rollback effectué", 3)

                    Exit Sub
                Else
                    SBOTools.AddLog("ProlongeContrat_Validation : Mise à jour du contrat " & TypeContrat & " effectuée", 5)

                    SBOTools.AddLog("ProlongeContrat_Validation : Ajout de l'événement dans IXVINOR_LOCAONE_EVTCS", 4)

                    ' The event key is computed inside the INSERT: the maximum numeric code plus
                    ' 1, or '0' on an empty table, used for both code and name. For example,
                    ' existing codes 0 to 41 give 42. Selecting only aggregates from the table
                    ' yields exactly one row, so one event is inserted. U_Date1 is the old end
                    ' date, U_Date2 the new one, U_Libelle1 the comment and U_Libelle2 the motif.
                    SQLCR = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1,U_Date2, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " & _
                            "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & _
                            "cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & _
                            NewContractID & ", "
                    SQLCR &= "'" & StrClean(CS.CustomerCode) & "', "
                    ' The current date and time are stored as yyyyMMdd and HHmm text.
                    SQLCR &= "'" & Format(Date.Now, "yyyyMMdd") & "',"
                    SQLCR &= "'" & Format(Date.Now, "HHmm") & "',"
                    ' Nature is the fixed code 10 in both validation paths.
                    SQLCR &= "10" & ","
                    SQLCR &= "'" & Format(DateFinAnnulation, "yyyyMMdd") & "',"
                    SQLCR &= "'" & Format(CDate(oForm.DataSources.UserDataSources.Item("Date").Value), "yyyyMMdd") & "',"
                    SQLCR &= "'" & StrClean(oForm.DataSources.UserDataSources.Item("Commentair").Value.ToString) & "',"
                    SQLCR &= "'" & StrClean(oForm.Items.Item("cMotif").Specific.Value.ToString) & "',"
                    SQLCR &= "'',"
                    SQLCR &= "'',"
                    SQLCR &= "'" & StrClean(SBOcomp.UserName) & "',"
                    SQLCR &= "'" & StrClean(My.Computer.Name) & "'"
                    SQLCR &= " FROM [@IXVINOR_LOCAONE_EVTCS]"

                    SBOTools.AddLog("ProlongeContrat_Validation : " & SQLCR, 6)
                    oRec.DoQuery(SQLCR)

                    'nouveau traitement
                    AnnulationProlonge.AddLastEvtCS()
                End If

                '-- Intégration du motif prélèvement aux devis 
                '---- le CS est intégralement prolongé ?
                If NewContractID = NewContractPartielID Then
                    '----- oui
                    SBOTools.AddLog("ProlongeContrat_Validation : Modification du Devis ; prolongation totale (maj motif prolongation à '" & TypeProlongation & "')", 4)

                    ' Full extension: the quotation linked to the contract's extension record
                    ' (U_NumDevis matched to the OQUT DocNum) gets the motif on all its QUT1
                    ' lines. If no quotation matches, nothing changes.
                    oRec.DoQuery("Select T0.U_NumDevis,T1.docentry from [@IXVINOR_CONTRATSERVICE] T0 inner join OQUT T1 on T0.U_NumDevis=T1.DocNum  where T0.code='" & NewContractID & "'")
                    If oRec.EoF = False Then
                        oRec.DoQuery("UPDATE QUT1 SET U_IXVINOR_LocaOne_MotPr='" & StrClean(TypeProlongation) & "' WHERE DocEntry=" & oRec.Fields.Item(1).Value.ToString)
                    End If
                Else
                    '----- non
                    SBOTools.AddLog("ProlongeContrat_Validation : Modification des Devis ; prolongation partielle.", 4)

                    '-- Clôture des devis ou modification des devis en prenant en compte le motif de prélèvement

                    oRec.DoQuery("Select T0.U_NumDevis,T1.docentry from [@IXVINOR_CONTRATSERVICE] T0 inner join OQUT T1 on T0.U_NumDevis=T1.DocNum  where T0.code='" & NewContractID & "'")

                    ' Partial extension: the original quotation is closed, then duplicated twice
                    ' from its DocEntry, using the series from GetSoucheDevisModele("U_Souche").
                    ' The first copy stays with the original contract. The second copy receives
                    ' the motif and goes with the split-off contract.
                    If oRec.EoF = False Then

                        '---- clôture l'ancien devis

                        DevisOldContrat = oRec.Fields.Item(0).Value.ToString

                        ' The number of the closed quotation is kept in the undo record.
                        AnnulationProlonge.AncienDevis = DevisOldContrat

                        SBOTools.AddLog("ProlongeContrat_Validation : Modification des Devis : Clôture de l'ancien devis (" & DevisOldContrat.ToString & ")", 4)

                        frmDevis.CloseDevis(DevisOldContrat)

                        '---- Creation nouveau devis
                        DevisOldContratDocEntry = ""
                        If DevisOldContratDocEntry = "" Then
                            ' DuplicateClosedQuotations returns the new DocEntry, or an empty
                            ' string on failure. An empty result triggers the rollback below, with
                            ' SBOTools.LastErrorString as the reason.
                            DevisOldContratDocEntry = SBOTools.DuplicateClosedQuotations(oRec.Fields.Item(1).Value.ToString, GetSoucheDevisModele("U_Souche"), True)
                        End If

                        'Si aucun document n'a été crée, indiquer l'erreur de création
                        If DevisOldContratDocEntry = "" Then
                            SBOTools.SetStatusBarMessage("LocaOne : Impossible de prolonger le contrat de service " & TypeContrat & " ! la modification des devis à échouée : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            SBOTools.AddLog("ProlongeContrat_Validation : Rollback effectué", 3)
                            Exit Sub
                        Else
                            SBOTools.AddLog("ProlongeContrat_Validation : Modification des Devis : Devis ancien contrat (DocEntry): " & DevisOldContratDocEntry, 4)
                        End If

                        '-- Creation Nouveau devis
                        DevisNewContratDocEntry = ""
                        If DevisNewContratDocEntry = "" Then
                            ' Uses the same source DocEntry as the first copy, so both new
                            ' quotations start from the closed original.
                            DevisNewContratDocEntry = SBOTools.DuplicateClosedQuotations(oRec.Fields.Item(1).Value.ToString, GetSoucheDevisModele("U_Souche"), True)
                        End If

                        'Si aucun document n'a été crée, indiquer l'erreur de création
                        If DevisNewContratDocEntry = "" Then
                            SBOTools.SetStatusBarMessage("LocaOne : Impossible de prolonger le contrat de service " & TypeContrat & " ! la modification des devis à échouée : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            SBOTools.AddLog("ProlongeContrat_Validation : Rollback effectué", 3)
                            Exit Sub
                        Else
                            SBOTools.AddLog("ProlongeContrat_Validation : Modification des Devis : Devis nouveau contrat (DocEntry): " & DevisNewContratDocEntry & " : Affectation motif prélèvement '" & TypeProlongation & "'", 4)
                            oRec.DoQuery("UPDATE QUT1 SET U_IXVINOR_LocaOne_MotPr='" & StrClean(TypeProlongation) & "' WHERE DocEntry=" & DevisNewContratDocEntry.ToString)
                        End If


                        '-- Mise à jour de l'extention pour les devis: clôturé et nouveau (car docnum changé)
                        SBOTools.AddLog("ProlongeContrat_Validation : Modification des extentions des CS avec les nouveaux devis", 4)
                        ' The extension table stores DocNum rather than DocEntry, so each copy's
                        ' DocNum is looked up in OQUT. The original contract then points at the
                        ' first copy and the split-off contract at the second.
                        oRec.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_NumDevis=(select docnum from OQUT where docEntry='" & DevisOldContratDocEntry & "') where code='" & NewContractID.ToString & "'")
                        oRec.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_NumDevis=(select docnum from OQUT where docEntry='" & DevisNewContratDocEntry & "') where code='" & NewContractPartielID.ToString & "'")

                        SBOTools.AddLog("ProlongeContrat_Validation : Nouveaux devis générés, il faudra modifier les devis manuellement", 4)

                    End If

                End If 'fin test TotalPartial
                '--End Intégration du Motif prélèvement

                'Intégration de la périodicité de facturation au Contrat Source
                Dim FrequChanged As Boolean = False
                Dim DevisSource As String = ""
                ' Only L forms carry a billing frequency into the extension table, and only for
                ' the contract actually extended.
                If SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssPRL" Then
                    SBOTools.AddLog("ProlongeContrat_Validation : Modification de l'extention du CS", 4)
                    oRec.DoQuery("select * from [@IXVINOR_CONTRATSERVICE] where code='" & NewContractPartielID & "'")
                    If oRec.EoF = False Then
                        ' A change is detected when either the unit or the quantity differs from
                        ' the form's FreqUnit/FreqQte ValueEx. The old pair and the source
                        ' quotation number are kept for the undo record and the warning below,
                        ' then both fields are overwritten.
                        If Not ((oRec.Fields.Item("U_FrequUnite").Value = oForm.DataSources.UserDataSources.Item("FreqUnit").ValueEx) _
                           And (oRec.Fields.Item("U_FrequQte").Value = oForm.DataSources.UserDataSources.Item("FreqQte").ValueEx)) Then
                            FrequChanged = True
                            DevisSource = oRec.Fields.Item("U_numDevis").Value
                            AnnulationProlonge.U_FrequQte = oRec.Fields.Item("U_FrequQte").Value.ToString
                            AnnulationProlonge.U_FrequUnite = oRec.Fields.Item("U_FrequUnite").Value.ToString
                            SQLCR = "Update [@IXVINOR_CONTRATSERVICE] set U_FrequUnite='" & StrClean(oForm.DataSources.UserDataSources.Item("FreqUnit").ValueEx) & "',  U_FrequQte='" & StrClean(oForm.DataSources.UserDataSources.Item("FreqQte").ValueEx) & "' where code='" & NewContractPartielID.ToString & "'"
                            SBOTools.AddLog("ProlongeContrat_Validation : " & SQLCR, 6)
                            oRec.DoQuery(SQLCR)
                        End If
                    End If
                End If

                'Enregistrement de l'operation 
                frmAssistantProlongeContrat_NumOp = AnnulationProlonge.Save()
                UpdateActivity(pFormUID, frmAssistantProlongeContrat_NumOp)
                '######## Fin traînement FE et CS

                'Validation du traitement avant mise à jour devis modèle CS
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
                'Mise à jour devis modèle
                UpdateDevisModeleContractID(CInt(NewContractPartielID))

                ' This runs after the commit and the model-quotation update for the extended
                ' contract. A frequency change opens the source quotation for manual update in the
                ' full case only; in the partial case, the two new quotations are opened below
                ' instead.
                If FrequChanged Then
                    SBOApp.MessageBox("ATTENTION. Vous avez modifié la périodicité de facturation de ce contrat. Vous devrez modifier manuellement le devis modèle pour ajuster le montant de la facture.", 1, "Ok")
                    If NewContractID = NewContractPartielID Then
                        FrmDevToUpdate.Add(frmDevis.OpenDevisUpdate(DevisSource, ""))
                    Else
                        'Lorsque la Prolongation du Contrat n'est pas totale, les devis visés sont modifiés manuellement
                    End If
                End If

                ' Partial extension: both quotation copies are opened by DocEntry, each labelled
                ' with the contract it belongs to, and added to FrmDevToUpdate.
                If NewContractID <> NewContractPartielID Then
                    SBOApp.MessageBox("ATTENTION : La prolongation du contrat étant partielle, deux devis ont été générés. Vous devez les modifier manuellement.", 1, "Ok")
                    FrmDevToUpdate.Add(frmDevis.OpenDevisUpdateByDocEntry(DevisOldContratDocEntry, "Contrat non prolongé (" & NewContractID & ")"))
                    FrmDevToUpdate.Add(frmDevis.OpenDevisUpdateByDocEntry(DevisNewContratDocEntry, "Nouveau Contrat (" & NewContractPartielID & ")"))
                End If

                'PROPOSITION édition de l'avenant
                Dim sboGridX As SAPbouiCOM.Grid
                Dim oSelectedRowsX As SAPbouiCOM.SelectedRows
                ' Column 1 of the selected contract row supplies the customer code for the
                ' amendment.
                sboGridX = SBOApp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
                oSelectedRowsX = sboGridX.Rows.SelectedRows

                SBOTools.AddLog("ProlongeContrat_Validation : Proposition d'édition de document", 5)
                ' Oui (button 1) opens the model selection screen for an amendment with the prefix
                ' Av_Prolong. The amendment is tied to the saved operation number and to the
                ' extended contract. The screen's parameters are reset first, then set one by one
                ' before the load.
                If SBOApp.MessageBox("Voulez-vous générer le document ""Prolongation de Contrat""?", 1, "Oui", "Non") = 1 Then

                    If NewContractID <> NewContractPartielID Then
                        SBOApp.MessageBox("ATTENTION : Pour que les tarifs apparaissent correctement sur l'avenant, vous devez avoir correctement modifié les devis et validé les modifications. Veillez donc à ce que les devis soient bien validés avant de sélectionner le modèle d'édition.", 1, "Ok")
                    End If

                    SBOTools.AddLog("ProlongeContrat_Validation : Edition du document (Prolongation de contrat)", 4)
                    ' Parametres de selection du modele 
                    frmSelectionModeleContrat.ResetParam()
                    ' Liste des devis à mettre à jour
                    frmSelectionModeleContrat.ListeOfFrmDevisToUpdate = FrmDevToUpdate
                    frmSelectionModeleContrat.CardCode = sboGridX.DataTable.GetValue(1, oSelectedRowsX.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))
                    frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                    frmSelectionModeleContrat.PrefixDoc = "Av_Prolong"
                    frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                    frmSelectionModeleContrat.insID = Nothing
                    frmSelectionModeleContrat.Operation = AnnulationProlonge.NumOperation
                    frmSelectionModeleContrat.ContractID = NewContractPartielID
                    ' Chargement de l'écran 
                    frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                End If

                'AFFECTATION CorrectServiceCalls
                SBOTools.AddLog("ProlongeContrat_Validation : Correction des appels de service", 4)
                ' This runs after the commit, so a failure here is only reported and the extension
                ' itself is kept.
                If Not SBOTools.CorrectServiceContractNextKey() Then
                    SBOTools.SetStatusBarMessage("LocaOne : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    SBOApp.MessageBox("La prolongation du contrat a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.", 1, "Ok")
                Else
                    SBOTools.SetStatusBarMessage("LocaOne : Prolongation du contrat effectué.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    SBOApp.MessageBox("Prolongation du contrat effectué.", 1, "Ok")
                End If

                'Fermer la fenetre
                SBOTools.AddLog("ProlongeContrat_Validation : Fermeture de la fenêtre", 4)
                oForm.Close()

            Else
                SBOTools.SetStatusBarMessage("LocaOne : frmAssistantProlongeContrat_Validation : Impossible d'accéder au contrat de service numéro " & NewContractID.ToString, SAPbouiCOM.BoMessageTime.bmt_Long, True)
            End If
        Catch excep As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantProlongeContrat_Validation : " & excep.Message & " (Stacktrace=" & excep.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
            ' A rollback happens only when a transaction is open, because the prechecks and
            ' everything after the commit run outside one. The log line is written in every case.
            If SBOTools.InTransaction Then
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
            SBOTools.AddLog("ProlongeContrat_Validation : Rollback effectué", 3)
        End Try
    End Sub

    ''' <summary>
    ''' Extension for the C variant, with no equipment-card selection, split, motif, quotation or
    ''' frequency handling. It checks the date and service calls, moves the contract and line end
    ''' dates to the entered date, and logs an event. It can also prefill a new delivery document
    ''' with one pair of rows per equipment card on the contract.
    ''' </summary>
    Public Sub frmAssistantProlongeContrat_ValidationCD(ByVal pFormUID As String)
        Dim DateFinCTR As DateTime
        Dim SQLCR As String
        Dim Affaire As String
        Dim msgtoUser As String = ""
        Dim max As Integer
        Dim myError As Integer
        Dim CS As SAPbobsCOM.ServiceContracts
        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
        Dim oItems As SAPbouiCOM.Items = oForm.Items

        Dim NewContractID As String
        Dim SerialNumberrs As String = ""

        Dim sboGrid As SAPbouiCOM.Grid = oItems.Item("gSelection").Specific
        Dim rs As SAPbobsCOM.Recordset
        Dim serie As SAPbouiCOM.EditText
        Dim mat As SAPbouiCOM.Matrix

        Try

            SBOTools.AddLog("ProlongeContrat_ValidationCD : Début", 3)

            CS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            'Contrôle de pré-requis avant la prolongation du contrat
            '---Date renseignée
            If SBOTools.GetValEditText(pFormUID, "Date") = "" Then
                SBOTools.AddLog("ProlongeContrat_ValidationCD : Date d'opération non valide", 4)
                SBOApp.MessageBox("Veuillez renseigner la date de l'opération", 1, "Ok")
                Exit Sub
            End If

            'Initialisations des variables
            NewContractID = sboGrid.DataTable.GetValue(0, sboGrid.GetDataTableRowIndex(sboGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))

            ' Here the service-call check runs before the contract is loaded, unlike in
            ' Validation.
            If checkServicesCallsOnCS(NewContractID.ToString) Then
                SBOTools.AddLog("ProlongeContrat_ValidationCD : Validation impossible, un appel de service existe sur ce contrat (" & NewContractID.ToString & ")", 4)
                SBOApp.MessageBox("Validation impossible, un appel de service existe sur ce contrat", 1, "Ok")
                Exit Sub
            End If

            'si le contrat existe
            If CS.GetByKey(CInt(NewContractID)) Then

                'Si la date de fin du contrat est inférieure à la date du jour, demander confirmation
                If CS.EndDate > SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "Date")) Then
                    Dim confirm As Integer
                    ' Same confirmation as in Validation: it is requested when the current end
                    ' date is after the entered date, and anything other than Oui aborts.
                    confirm = SBOApp.MessageBox("La nouvelle date de fin de contrat est inférieure à la date actuelle. Etes-vous sûr?", 1, "Oui", "Non")
                    If confirm <> 1 Then Exit Sub
                End If

                'Mise à jour du contrat
                DateFinCTR = CS.EndDate

                ' DateFinCTR keeps the previous end date for the event's U_Date1. The header,
                ' U_IXVINOR_FINCTR and each line are then set to the entered date.
                CS.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "Date"))
                CS.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "Date"))
                CS.UserFields.Fields.Item("U_IXVINOR_SUIVIREN").Value = "-"

                'Modification des dates de fin individuelles dans les lignes d'articles
                For i As Integer = 0 To CS.Lines.Count - 1
                    CS.Lines.SetCurrentLine(i)
                    CS.Lines.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "Date"))
                Next

                'Modification du contrat séléctionné pour la prolongation
                myError = CS.Update()
                ' On failure, the error code and text go to the status bar and the method stops.
                If (myError <> 0) Then

                    SBOcomp.GetLastError(max, msgtoUser)
                    SBOTools.SetStatusBarMessage("LocaOne : Impossible de prolonger le contrat de service ! Err#" & max.ToString & ":" & msgtoUser, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    SBOTools.AddLog("ProlongeContrat_ValidationCD : Rollback effectué", 3)
                    Exit Sub
                Else
                    SBOTools.AddLog("ProlongeContrat_ValidationCD : Mise à jour du contrat effectuée", 5)
                    '**recuperation des numeros de series

                    Affaire = ""
                    SerialNumberrs = ""
                    ' Collects the name and serial of each equipment card on the contract, ending
                    ' each entry with 'µ'. For example, cards Pump/A1 and Valve/B2 give Affaire
                    ' 'Pump n°A1µValve n°B2µ' and SerialNumberrs 'A1µB2µ'. Splitting on 'µ' leaves
                    ' a trailing empty item, which is why the later loop stops at Length - 2.
                    rs.DoQuery("select itemName , internalSN  from OINS where InsId in (SELECT insID FROM CTR1 WHERE ContractID=" & NewContractID & ")")
                    While rs.EoF = False
                        Affaire = Affaire & rs.Fields.Item(0).Value.ToString & " n°" & rs.Fields.Item(1).Value.ToString & "µ"
                        SerialNumberrs = SerialNumberrs & rs.Fields.Item(1).Value.ToString & "µ"
                        rs.MoveNext()
                    End While

                    ' valeurs = numeros de series separes par "µ"
                    SBOTools.AddLog("ProlongeContrat_ValidationCD : Ajout de l'événement dans IXVINOR_LOCAONE_EVTCS", 4)

                    'Ajout de la date de fin dans l'historique des contrats de service

                    SQLCR = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1,U_Date2, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " & _
                            "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & _
                            "cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & _
                            NewContractID & ", "
                    ' Same event layout and key rule as in Validation, except that U_Libelle2
                    ' stays empty because this variant has no motif.
                    SQLCR &= "'" & StrClean(CS.CustomerCode) & "', "
                    SQLCR &= "'" & Format(Date.Now, "yyyyMMdd") & "',"
                    SQLCR &= "'" & Format(Date.Now, "HHmm") & "',"
                    SQLCR &= "10" & ","
                    SQLCR &= "'" & Format(DateFinCTR, "yyyyMMdd") & "',"
                    SQLCR &= "'" & Format(CDate(oForm.DataSources.UserDataSources.Item("Date").Value), "yyyyMMdd") & "',"
                    SQLCR &= "'" & StrClean(oForm.DataSources.UserDataSources.Item("Commentair").Value.ToString) & "',"
                    SQLCR &= "'',"
                    SQLCR &= "'',"
                    SQLCR &= "'',"
                    SQLCR &= "'" & StrClean(SBOcomp.UserName) & "',"
                    SQLCR &= "'" & StrClean(My.Computer.Name) & "'"
                    SQLCR &= " FROM [@IXVINOR_LOCAONE_EVTCS]"

                    SBOTools.AddLog("ProlongeContrat_ValidationCD : " & SQLCR, 6)
                    rs.DoQuery(SQLCR)

                    'PROPOSITION Création bon de livraison
                    SBOTools.AddLog("ProlongeContrat_ValidationCD : Proposition d'edition du document ", 5)
                    Dim sboGridX As SAPbouiCOM.Grid
                    Dim oSelectedRowsX As SAPbouiCOM.SelectedRows
                    sboGridX = SBOApp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
                    oSelectedRowsX = sboGridX.Rows.SelectedRows

                    'Ajout de la création BL
                    If SBOApp.MessageBox("Voulez vous créer le bon de livraison ?", 1, "Oui", "Non") = 1 Then
                        SBOTools.AddLog("ProlongeContrat_ValidationCD : Edition du document ", 4)
                        ' Menu 2051 opens a new document form, which becomes the active form. Its
                        ' item 4 receives the customer code from column 1 of the selected
                        ' contract.
                        SBOApp.Menus.Item("2051").Activate()
                        CType(SBOforms.ActiveForm.Items.Item("4").Specific, SAPbouiCOM.EditText).Value = sboGridX.DataTable.GetValue(1, oSelectedRowsX.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString

                        ' Reloads the OCTR row of the selected contract (column 0) to fill the
                        ' contract and period fields below.
                        rs.DoQuery("select * from [OCTR] where contractId=" & sboGridX.DataTable.GetValue(0, oSelectedRowsX.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString)

                        'Ouverture des champs utilisateur du formulaire si nécessaire
                        Dim clef As String 'Cle du formulaire
                        Try
                            ' Looks for the user-fields form (type -140) paired with the active
                            ' document through its TypeCount. If that lookup throws, menu 6913 is
                            ' activated to open it, and the document form is selected again so
                            ' that later ActiveForm calls still target it.
                            SBOforms.GetFormByTypeAndCount(-140, SBOforms.ActiveForm.TypeCount)
                        Catch e As Exception
                            clef = SBOforms.ActiveForm.UniqueID
                            SBOApp.ActivateMenuItem("6913")
                            SBOforms.Item(clef).Select()
                        End Try

                        ' U_IXVINOR_ContractID receives the contract ID from the reloaded OCTR
                        ' row.
                        CType(SBOforms.GetFormByTypeAndCount(-140, SBOforms.ActiveForm.TypeCount).Items.Item("U_IXVINOR_ContractID").Specific, SAPbouiCOM.EditText).Value = rs.Fields.Item("ContractID").Value.ToString
                        CType(SBOforms.GetFormByTypeAndCount(-140, SBOforms.ActiveForm.TypeCount).Items.Item("U_IXVINOR_DebPer").Specific, SAPbouiCOM.EditText).Value = Format(rs.Fields.Item("StartDate").Value, "yyyyMMdd")
                        ' The period start and end come from OCTR, read after the update, and are
                        ' written as yyyyMMdd. The end is the EndDate the extension has just
                        ' written.
                        CType(SBOforms.GetFormByTypeAndCount(-140, SBOforms.ActiveForm.TypeCount).Items.Item("U_IXVINOR_FinPer").Specific, SAPbouiCOM.EditText).Value = Format(rs.Fields.Item("EndDate").Value, "yyyyMMdd")

                        '**selection serie avec prefix de la table params 
                        rs.DoQuery("Select seriesName FROM NNM1 Where Series=" & Trim(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_SoucheP").Value.ToString()))
                        ' The series named by the U_SoucheP parameter is selected in combo item 88
                        ' by description. A missing series or a failed selection is ignored,
                        ' leaving the form's current series in place.
                        If rs.EoF = False Then
                            Try
                                CType(SBOforms.ActiveForm.Items.Item("88").Specific, SAPbouiCOM.ComboBox).Select(rs.Fields.Item("SeriesName").Value.ToString.Trim, SAPbouiCOM.BoSearchKey.psk_ByDescription)
                            Catch ecept As Exception
                            End Try
                        End If

                        ' Matrix item 38 gets two rows per equipment card. With two cards: row 1
                        ' holds the U_ArtLocP article and serial A1; row 2 holds '-' with 'Pump
                        ' n°A1' typed into column 3; row 3 holds the article and B2; row 4 holds
                        ' '-' with 'Valve n°B2'. No row is added after the last pair.
                        mat = SBOforms.ActiveForm.Items.Item("38").Specific

                        'compteur de ligne pour la matrix
                        Dim count As Integer = 1

                        'boucle sur le nombre de machines du contrat 
                        For index As Integer = 0 To Affaire.Split("µ"c).Length - 2

                            'insertion text dans 1ere colonne avec le compteur de ligne 
                            serie = mat.Columns.Item("1").Cells.Item(count).Specific
                            serie.Value = Trim(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_ArtLocP").Value.ToString())

                            'insertion de la value des numéros de serie  (u_IXVINOR_Serial) dans la matrice 
                            serie = mat.Columns.Item("U_IXVINOR_SERIAL").Cells.Item(count).Specific
                            ' Pairing SerialNumberrs and Affaire by index relies on both strings
                            ' being built in the same loop and in the same order.
                            serie.Value = SerialNumberrs.Split("µ"c)(index)

                            'ajout de la ligne suivante 
                            mat.AddRow()
                            count = count + 1

                            'insertion text dans 1ere colonne avec le compteur de ligne 
                            serie = mat.Columns.Item("1").Cells.Item(count).Specific
                            serie.Value = "-"

                            'clic texarea ajout de l'affaire
                            serie = mat.Columns.Item("3").Cells.Item(count).Specific
                            ' Column 3 is filled by clicking the cell and typing the text one
                            ' character at a time through SendKeys, ending with Ctrl+Tab to leave
                            ' the cell.
                            mat.Columns.Item("3").Cells.Item(count).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            For j As Integer = 0 To Affaire.Split("µ"c)(index).Length - 1
                                If Affaire.Split("µ"c)(index)(j) <> "µ" Then
                                    SBOApp.SendKeys(Affaire.Split("µ"c)(index)(j))
                                End If
                            Next
                            SBOApp.SendKeys("^{TAB}")

                            ' The next row is added only when another card follows.
                            If index <> Affaire.Split("µ"c).Length - 2 Then
                                mat.AddRow()
                                count = count + 1
                            End If

                        Next
                    Else
                        SBOTools.AddLog("ProlongeContrat_ValidationCD : Pas d'édition du document", 5)
                    End If

                    'AFFECTATION CorrectServiceCalls
                    If Not SBOTools.CorrectServiceContractNextKey() Then
                        ' As in Validation, a failed service-contract key correction is only
                        ' reported; the contract has already been updated.
                        SBOTools.SetStatusBarMessage("LocaOne : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        SBOApp.MessageBox("La prolongation du contrat a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.", 1, "Ok")
                    Else
                        SBOTools.SetStatusBarMessage("LocaOne : Prolongation du contrat effectué.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        SBOApp.MessageBox("Prolongation du contrat effectué.", 1, "Ok")
                    End If

                    'Fermer la fenetre
                    SBOTools.AddLog("ProlongeContrat_ValidationCD : Fermeture de la fenêtre", 4)
                    oForm.Close()

                End If
            Else
                ' Reached when the contract ID from the grid does not load, in which case nothing
                ' has been written.
                SBOTools.SetStatusBarMessage("LocaOne : frmAssistantProlongeContrat_ValidationCD : Impossible d'accéder au contrat de service numéro " & NewContractID.ToString, SAPbouiCOM.BoMessageTime.bmt_Long, True)
            End If

        Catch excep As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantProlongeContrat_ValidationCD : " & excep.Message & " (Stacktrace=" & excep.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
            If SBOTools.InTransaction Then
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
            SBOTools.AddLog("ProlongeContrat_Validation : Rollback effectué", 3)
        End Try
    End Sub

    'Scinder le contrat de service
    Public Function frmAssistantProlongeContrat_ScindeContrat(ByVal pFormUID As String) As String
        ' Splits the selected contract by partitioning the gSelFE rows: selected cards go to
        ' FEaScinder and the rest to FEaGarder, and ScindeContrat returns the ID of the new
        ' contract. Any exception is shown on the status bar and turned into an empty string,
        ' which Validation treats as failure and rolls back.
        Dim NumDuContrOrigine As String
        Dim FEaGarder, FEaScinder As New Collection
        Dim RetNewContract As String
        Dim myError As Integer

        Try
            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
            Dim oItems As SAPbouiCOM.Items = oForm.Items
            Dim sboGrid As SAPbouiCOM.Grid = oItems.Item("gSelection").Specific
            Dim sboGridFE As SAPbouiCOM.Grid = oItems.Item("gSelFE").Specific


            NumDuContrOrigine = sboGrid.DataTable.GetValue(0, sboGrid.GetDataTableRowIndex(sboGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))

            ' myError is used here only as the row index.
            For myError = 0 To sboGridFE.Rows.Count - 1
                If sboGridFE.Rows.IsSelected(myError) = True Then
                    SBOTools.AddLog("frmAssistantProlongeContrat_ScindeContrat : contrat : " & NumDuContrOrigine & " : Scindage du contrat : Transfert de la FE " & sboGridFE.DataTable.GetValue(0, myError).ToString & " vers le nouveau Contrat", 4)
                    ' Column 0 of the FE grid holds the card's InsID, the same column Validation
                    ' reads when updating cards.
                    FEaScinder.Add(sboGridFE.DataTable.GetValue(0, myError))
                Else
                    FEaGarder.Add(sboGridFE.DataTable.GetValue(0, myError))
                End If
            Next

            RetNewContract = ScindeContrat(NumDuContrOrigine, FEaGarder, FEaScinder)

        Catch excep As Exception
            SBOTools.SetStatusBarMessage("ProlongeContrat_ValidationPartielle :" & excep.Message, SAPbouiCOM.BoMessageTime.bmt_Long, True)
            RetNewContract = ""
        End Try

        Return RetNewContract

    End Function


End Module
