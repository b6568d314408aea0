' Drives the navigation of a multi-pane service-activation wizard form, covering clicks on the
' selection grid, the next, previous and create buttons, and the series combo. A grid click either
' re-sorts the grid or changes the row selection. The first selected row then fills the shared
' module fields (key, source document type, customer code) that later panes read. Next validates
' the current pane, then advances PaneLevel up to frmAssistantMiseEnService_NbEcran, loading each
' pane as it is reached. On the last pane it asks for confirmation before calling the validation
' routine, while Previous only steps back without reloading anything.
Imports LorriNo.SBOTools
Imports SAPbobsCOM
Imports SAPbouiCOM

Partial Module frmAssistantMiseEnService

    ''' <summary>
    ''' A click on the row-header column changes neither the sort nor the selection, but still falls
    ''' through to the refresh from the current selection below. Row -1 on any other column is a
    ''' header click that rebuilds the sort and reloads the grid. Without Ctrl the selection is
    ''' cleared first, so the clicked row ends up selected alone. With Ctrl the row is toggled:
    ''' clicking an already selected row 3 removes it.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Dim iRow As Integer
        Dim oGrid As SAPbouiCOM.Grid
        Dim oRs As SAPbobsCOM.Recordset
        Dim sMessage As String
        Dim oCondition As SAPbouiCOM.Condition
        Dim oConditions As SAPbouiCOM.Conditions
        Dim sGroupCode As String, sGroupName As String
        Dim oRsGroupe As SAPbobsCOM.Recordset

        Try
            oGrid = CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)
            If pEvent.ColUID <> "RowsHeader" Then
                If pEvent.Row = -1 Then
                    If pEvent.ColUID.ToString().Trim() = ">" Then
                        frmAssistantMiseEnService_ReqSql_OrderBy = ""
                    Else
                        ' The column UID is placed directly in the ORDER BY, so sorting works only
                        ' if grid column UIDs match the query's column names; the ">" column
                        ' clears the sort instead.
                        frmAssistantMiseEnService_ReqSql_OrderBy = " ORDER BY [" & pEvent.ColUID & "]"
                    End If
                    frmAssistantMiseEnService_LoadSelect(pFormUID, False)
                Else
                    If pEvent.Modifiers <> BoModifiersEnum.mt_CTRL Then
                        oGrid.Rows.SelectedRows.Clear()
                    End If
                    If oGrid.Rows.IsSelected(pEvent.Row) Then
                        oGrid.Rows.SelectedRows.Remove(pEvent.Row)
                    Else
                        oGrid.Rows.SelectedRows.Add(pEvent.Row)
                    End If
                End If
            End If

            If oGrid.Rows.SelectedRows.Count > 0 Then
                ' Only the first row in selection order drives the shared fields;
                ' GetDataTableRowIndex converts the grid row into the DataTable row the values are
                ' read from, since the two indexes can differ.
                iRow = oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_SelectionOrder))
                frmAssistantMiseEnService_Key = CStr(oGrid.DataTable.GetValue(0, iRow))
                frmAssistantMiseEnService_TypeDocSource = CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value

                ' The customer code column depends on the source type: column 3 for "L", column 2
                ' for "G", and column 5 only on the IXVINOR_FAssMESE form type for the other
                ' cases.
                Select Case frmAssistantMiseEnService_TypeDocSource
                    Case "L"
                        frmAssistantMiseEnService_CardCode = CStr(oGrid.DataTable.GetValue(3, iRow))
                        oRs = CType(SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
                        ' Lists serial numbers from the lines of the selected document (baseentry
                        ' = the key in column 0) that are covered by an active contract whose
                        ' service type is not 'W'; any row found blocks the activation.
                        oRs.DoQuery("select sri1.itemcode, osri.intrserial, octr.contractid, octr.CstmrCode, octr.CstmrName, octr.Descriptio from sri1 INNER JOIN OSRI ON OSRI.ItemCode=SRI1.ItemCode AND OSRI.SysSerial=SRI1.SysSerial left join ctr1 on ctr1.itemcode=sri1.itemcode and ctr1.internalsn=osri.intrserial left join octr on octr.contractid=ctr1.contractid where octr.srvctype<>'W' and octr.status='A' and sri1.baseentry=" & oGrid.DataTable.GetValue(0, iRow).ToString())
                        If Not oRs.EoF Then
                            sMessage = "Ce BL contient une ou plusieurs FE déjà associées à un contrat actif (autre que de garantie) et ne peut donc faire l'objet d'une mise en service." & vbCrLf & vbCrLf
                            While Not oRs.EoF
                                sMessage = sMessage & oRs.Fields.Item(0).Value.ToString() & " - " & oRs.Fields.Item(1).Value.ToString() & " : Contrat " & oRs.Fields.Item(2).Value.ToString() & ", Client " & oRs.Fields.Item(3).Value.ToString() & " " & oRs.Fields.Item(4).Value.ToString() & " (" & oRs.Fields.Item(5).Value.ToString() & ")" & vbCrLf
                                oRs.MoveNext()
                            End While
                            SBOapp.MessageBox(sMessage & vbCrLf, 1, "Ok", "", "")
                            ' Leaving here skips the bank details and the serial number search,
                            ' and "Suivant" is disabled. Key, TypeDocSource and CardCode keep the
                            ' values already set above.
                            SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
                            Exit Sub
                        End If
                    Case "G"
                        frmAssistantMiseEnService_CardCode = CStr(oGrid.DataTable.GetValue(2, iRow))
                    Case Else
                        ' The customer is cleared only when no request number is entered, so a
                        ' customer already set through NumDemande is kept for the other source
                        ' types.
                        If GetValDataSource(pFormUID, "NumDemande", True) = "" Then
                            frmAssistantMiseEnService_CardCode = ""
                        End If
                        If SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssMESE" Then
                            frmAssistantMiseEnService_CardCode = CStr(oGrid.DataTable.GetValue(5, iRow))
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("NomClient").Value = CStr(oGrid.DataTable.GetValue(6, iRow))

                            oRsGroupe = CType(SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
                            ' Reads the customer's group code and name from the first row
                            ' returned, to restrict which customers the CFLClient choose-from-list
                            ' offers.
                            oRsGroupe.DoQuery("SELECT GroupCode, GroupName FROM OCRG WHERE GroupCode IN (SELECT GroupCode FROM OCRD WHERE CardCode='" & ObsaTix.Objets.StrClean(frmAssistantMiseEnService_CardCode) & "')")
                            sGroupCode = CStr(oRsGroupe.Fields.Item("GroupCode").Value)
                            sGroupName = CStr(oRsGroupe.Fields.Item("GroupName").Value)

                            ' Passing a freshly created collection to SetConditions resets the
                            ' list's conditions before the two conditions are rebuilt and applied
                            ' again at the end.
                            oConditions = CType(SBOapp.CreateObject(BoCreatableObjectType.cot_Conditions), SAPbouiCOM.Conditions)
                            SBOforms.Item(pFormUID).ChooseFromLists.Item("CFLClient").SetConditions(oConditions)

                            If oConditions.Count = 0 Then
                                oCondition = oConditions.Add()
                            Else
                                oCondition = oConditions.Item(0)
                            End If
                            ' The first condition limits the list to customers (CardType C) and is
                            ' ANDed with the customer or group condition that follows.
                            oCondition.Alias = "CardType"
                            oCondition.Operation = BoConditionOperation.co_EQUAL
                            oCondition.CondVal = "C"
                            oCondition.Relationship = BoConditionRelationship.cr_AND

                            If oConditions.Count = 1 Then
                                oCondition = oConditions.Add()
                            Else
                                oCondition = oConditions.Item(1)
                            End If
                            ' A group name starting with "0 " narrows the list to this exact
                            ' customer and also locks tCardCode; otherwise the list is limited to
                            ' the same group, e.g. group code 105 gives groupCode = 105.
                            If sGroupName.StartsWith("0 ") Then
                                oCondition.Alias = "CardCode"
                                oCondition.Operation = BoConditionOperation.co_EQUAL
                                oCondition.CondVal = frmAssistantMiseEnService_CardCode
                            ElseIf sGroupName.StartsWith("8 ") Then
                                oCondition.Alias = "groupCode"
                                oCondition.Operation = BoConditionOperation.co_EQUAL
                                oCondition.CondVal = sGroupCode
                            Else
                                oCondition.Alias = "groupCode"
                                oCondition.Operation = BoConditionOperation.co_EQUAL
                                oCondition.CondVal = sGroupCode
                            End If
                            SBOforms.Item(pFormUID).ChooseFromLists.Item("CFLClient").SetConditions(oConditions)

                            If sGroupName.StartsWith("0 ") Then
                                SBOforms.Item(pFormUID).Items.Item("tCardCode").Enabled = False
                            End If
                        End If
                End Select

                ' After the customer is known, its bank accounts are loaded into cRIB, the first
                ' bank-dependent fields are refreshed, the customer filter is reapplied and the
                ' serial numbers are searched.
                LoadCustomerRIB(pFormUID, "cRIB", frmAssistantMiseEnService_CardCode)
                frmAssistantMiseEnService_cRIB_ComboSelect(pFormUID)
                Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
                ModifConditionOnCFL(oForm, frmAssistantMiseEnService_CardCode)
                frmAssistantMiseEnService_FindFE(pFormUID)
                ' Clearing both prefilled flags makes the later panes fill themselves again for
                ' the new selection instead of keeping data from a previous one.
                frmAssistantMiseEnService_DevisPreRempli = False
                frmAssistantMiseEnService_Tab3PreRempli = False
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
            End If
        Catch ex As Exception
            ' Errors are only reported in the status bar and not rethrown, so the form stays open
            ' with whatever state was set before the failure.
            SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Short, True)
        End Try
    End Sub

    Public Sub frmAssistantMiseEnService_bSuivant_Click(ByVal pFormUID As String)
        ' On pane 2 a bank account without a mandate number (RUM) blocks moving on; pane 3 must
        ' pass frmAssistantMiseEnService_VerifTab3. Both checks also run before the final
        ' confirmation.
        If SBOforms.Item(pFormUID).PaneLevel = 2 AndAlso GetValDataSource(pFormUID, "RIB", True) <> "" AndAlso GetValDataSource(pFormUID, "RUM", True) = "" Then
            SBOapp.MessageBox("Veuillez saisir le numéro de mandat.", 1, "Ok", "", "")
            Exit Sub
        End If
        If SBOforms.Item(pFormUID).PaneLevel = 3 AndAlso Not frmAssistantMiseEnService_VerifTab3(pFormUID) Then
            Exit Sub
        End If

        Dim iReponse As Integer
        Dim sMessage As String
        Dim oGrid As SAPbouiCOM.Grid
        Dim oSelectedRows As SAPbouiCOM.SelectedRows
        Dim i As Integer

        ' With NbEcran = 4, Next on pane 3 moves to pane 4, loads it and renames the button
        ' "Terminer"; Next on pane 4 goes to the confirmation branch instead.
        If SBOforms.Item(pFormUID).PaneLevel < frmAssistantMiseEnService_NbEcran Then
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True
            SBOforms.Item(pFormUID).PaneLevel += 1
            Select Case SBOforms.Item(pFormUID).PaneLevel
                Case 2
                    frmAssistantMiseEnService_LoadTab2(pFormUID)
                Case 3
                    frmAssistantMiseEnService_LoadTab3(pFormUID)
                Case 4
                    frmAssistantMiseEnService_LoadTab4(pFormUID)
            End Select
            If SBOforms.Item(pFormUID).PaneLevel = frmAssistantMiseEnService_NbEcran Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If
        Else
            ' The prompt wording depends on the selected source type ("L", "G", "E" or any other
            ' value).
            Select Case CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value
                Case "L"
                    sMessage = "Confirmez-vous la mise en service du(des) BL numéro "
                Case "G"
                    sMessage = "Confirmez-vous la mise en service du(des) contrat(s) numéro "
                Case "E"
                    sMessage = "Confirmez-vous la mise en service du(des) numero(s) de serie "
                Case Else
                    sMessage = "Confirmez-vous la mise en service du(des) numéro(s) "
            End Select

            oGrid = CType(SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)
            oSelectedRows = oGrid.Rows.SelectedRows
            ' Appends column 1 of each selected row in row order, separated by ", "; the trailing
            ' separator is trimmed afterwards. With no row selected the prompt lists no numbers.
            For i = 0 To oGrid.Rows.SelectedRows.Count - 1
                sMessage = sMessage & oGrid.DataTable.GetValue(1, oSelectedRows.Item(i, BoOrderType.ot_RowOrder)).ToString() & ", "
            Next
            If sMessage.EndsWith(", ") Then
                sMessage = sMessage.Substring(0, sMessage.Length - 2)
            End If

            ' The return value 1 means the first button ("Oui") was pressed; any other answer
            ' leaves the wizard on its last pane without validating.
            iReponse = SBOapp.MessageBox(sMessage & " ?", 1, "Oui", "Non", "")
            If iReponse = 1 Then
                frmAssistantMiseEnService_Validation(pFormUID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the frmChantiers form for the customer held in the "Client" data source; with no
    ''' customer chosen, it only asks the user to pick one first.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_bCreer_Click(ByVal pFormUID As String)
        Try
            Dim oRs As SAPbobsCOM.Recordset = CType(SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            If Not String.IsNullOrEmpty(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Client").ValueEx) Then
                frmChantiers.frmChantiers_Load(pFormUID, SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Client").ValueEx)
                Exit Sub
            End If
            SBOapp.MessageBox("Veuillez d'abord sélectionner un client", 1, "Ok", "", "")
        Catch ex As Exception
            StatusBarSetText("LocaOne : frmAssistantMiseEnService_bCreer_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Going back always restores the "Suivant" caption, because the form can no longer be on the
    ''' last pane, and Previous is disabled once pane 1 is reached.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_bPrecedent_Click(ByVal pFormUID As String)
        If SBOforms.Item(pFormUID).PaneLevel > 1 Then
            SBOforms.Item(pFormUID).PaneLevel -= 1
            CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Suivant"
            If SBOforms.Item(pFormUID).PaneLevel <= 1 Then
                SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
            End If
        Else
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' The frmAssistantMiseEnService_EnCoursSelectModele flag suppresses this check while a
    ''' contract template is being selected, so series changes made during that step raise no
    ''' prompt.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_cSouche_ComboSelect(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        If frmAssistantMiseEnService_EnCoursSelectModele Then
            Exit Sub
        End If

        Dim oModele As SAPbobsCOM.ContractTemplates = CType(SBOcomp.GetBusinessObject(BoObjectTypes.oContractTemplates), SAPbobsCOM.ContractTemplates)
        Dim oComboModele As SAPbouiCOM.ComboBox
        Dim oComboSouche As SAPbouiCOM.ComboBox = CType(SBOforms.Item(pFormUID).Items.Item("cSouche").Specific, SAPbouiCOM.ComboBox)
        oComboModele = CType(SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific, SAPbouiCOM.ComboBox)
        Dim sSoucheModele As String
        Dim sSouche As String = oComboSouche.Selected.Value.Trim()

        ' Compares the chosen series with the template's U_IXVINOR_Souche user field. Answering
        ' "Non" (button 2) puts the template's series back, while a missing or unknown template
        ' clears the series.
        If oComboModele.Selected IsNot Nothing AndAlso oModele.GetByKey(oComboModele.Selected.Value) Then
            sSoucheModele = oModele.UserFields.Fields.Item("U_IXVINOR_Souche").Value.ToString().Trim()
            If Not sSoucheModele.Equals(sSouche) Then
                If SBOapp.MessageBox("Vous avez sélectionné une souche différente de celle du modèle de contrat. Confirmer?", 0, "Oui", "Non", "") = 2 Then
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Souche").Value = sSoucheModele
                End If
            End If
        Else
            SBOapp.MessageBox("Vous n'avez pas sélectionné de modèle de contrat.", 1, "Ok", "", "")
            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Souche").Value = ""
        End If
    End Sub

End Module
