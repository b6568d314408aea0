' Drives the grid-selection step of a transfer wizard on an SAP Business One form, holding the SQL
' used to list rental or warranty equipment cards (OINS) and service contracts (OCTR). The
' item-event router sends combo, button, grid, choose-from-list, focus and close events to handler
' routines. Picking a row in gSelection narrows the CFL_Client customer list to the row's customer
' group, reloads the equipment grid and copies the row's data into the form. The Suivant button
' stays enabled only while a row is selected. Public module fields carry state for the whole
' add-on.
Option Strict Off
Option Explicit On
Imports LorriNo
Imports ObsaTix

Module frmAssistantTransfert
    Public MG2S_FAssMES_Count As Integer
    Private Const frmAssistantTransfert_NbEcran As Integer = 3

    Private frmAssistantTransfert_NumeroFicheEquipementSource As String = ""
    ''' <summary>
    ''' Lists active equipment cards tied through CTR1 to a contract with SrvcType 'R' and U_TypeLoc
    ''' 'L', leaving out cards whose U_IXVINOR_DmdRestitu is 'Y'; ISNULL makes a null flag count as
    ''' not 'Y'. DISTINCT collapses a card linked to several such contracts, and 'WHERE 1=1' lets
    ''' further clauses be appended starting with AND. Column index 8 is 'Groupe du client'.
    ''' </summary>
    Public frmAssistantTransfert_ReqSqlFE As String = "select distinct OINS.insID as 'FE', OINS.itemCode as 'Code Article', OINS.itemName as 'Description article', OINS.internalSN as 'Numero de série', OINS.manufSN as 'Num. série fabric.',instLction as 'Lieu d''installation', customer as 'Code Client', custmrName as 'Intitulé Client', GroupName as 'Groupe du client' FROM OINS LEFT JOIN OCRD ON CardCode=customer LEFT JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode INNER JOIN CTR1 ON CTR1.InsID = OINS.InsID INNER JOIN OCTR ON CTR1.ContractID=OCTR.ContractID WHERE 1=1 AND OINS.Status='A' And OCTR.SrvcType='R' and OCTR.U_TypeLoc='L' AND ISNULL(OINS.U_IXVINOR_DmdRestitu,'')<>'Y'"
    ''' <summary>
    ''' Active 'S' contracts with SrvcType 'R' and U_TypeLoc 'L', minus any contract holding at
    ''' least one card flagged 'Y'. The left joins keep contracts whose customer or group has no
    ''' match, with a null group. Column index 1 is 'Groupe du client'.
    ''' </summary>
    Public frmAssistantTransfert_ReqSqlCS As String = "SELECT ContractID AS 'Contrat', GroupName as 'Groupe du client', CstmrCode as 'Code Client', CstmrName as 'Nom Client', CntctCode as 'Contact', Descriptio as 'Description', StartDate as 'Du', EndDate as 'Au' FROM OCTR LEFT JOIN OCRD ON OCRD.CardCode=OCTR.CstmrCode LEFT JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode WHERE SrvcType='R' and OCTR.U_TypeLoc='L' and OCTR.CntrcType='S' and OCTR.Status='A' and OCTR.ContractID NOT IN (SELECT ContractID FROM CTR1 INNER JOIN OINS ON OINS.InsID=CTR1.InsID WHERE ISNULL(OINS.U_IXVINOR_DmdRestitu,'')='Y')"
    ''' <summary>
    ''' Same as the contract query above, except U_TypeLoc must be 'A' or 'E' instead of 'L'.
    ''' </summary>
    Public frmAssistantTransfert_ReqSqlCS_Entretien As String = "SELECT ContractID AS 'Contrat', GroupName as 'Groupe du client', CstmrCode as 'Code Client', CstmrName as 'Nom Client', CntctCode as 'Contact', Descriptio as 'Description', StartDate as 'Du', EndDate as 'Au' FROM OCTR LEFT JOIN OCRD ON OCRD.CardCode=OCTR.CstmrCode LEFT JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode WHERE SrvcType='R' and (OCTR.U_TypeLoc='A' OR OCTR.U_TypeLoc='E') and OCTR.CntrcType='S' and OCTR.Status='A' and OCTR.ContractID NOT IN (SELECT ContractID FROM CTR1 INNER JOIN OINS ON OINS.InsID=CTR1.InsID WHERE ISNULL(OINS.U_IXVINOR_DmdRestitu,'')='Y')"
    ''' <summary>
    ''' Equipment cards on SrvcType 'W' contracts, excluding every 'W'/'S' contract that covers a
    ''' card also found on an 'R'/'S' contract. Without DISTINCT, a card linked to several
    ''' qualifying contracts appears once per link. Column layout matches the rental FE query, so
    ''' index 8 is the group here too.
    ''' </summary>
    Public frmAssistantTransfert_ReqSqlFE_Garantie As String = "select OINS.insID as 'FE', OINS.itemCode as 'Code Article', OINS.itemName as 'Description article', OINS.internalSN as 'Numero de série', OINS.manufSN as 'Num. série fabric.',instLction as 'Lieu d''installation', customer as 'Code Client', custmrName as 'Intitulé Client', GroupName as 'Groupe du client' FROM OINS LEFT JOIN OCRD ON CardCode=customer LEFT JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode INNER JOIN CTR1 ON CTR1.InsID = OINS.InsID INNER JOIN OCTR ON CTR1.ContractID=OCTR.ContractID WHERE OINS.Status='A' And OCTR.SrvcType='W' and CTR1.CONTRACTID not in(select OCTR.ContractID from CTR1 inner join OCTR on CTR1.ContractID=OCTR.ContractID WHERE SrvcType='W' and OCTR.CntrcType='S' and CTR1.InsId in(select INSID from CTR1 inner join OCTR on CTR1.ContractID=OCTR.ContractID WHERE SrvcType='R' and OCTR.CntrcType='S')) AND ISNULL(OINS.U_IXVINOR_DmdRestitu,'')<>'Y'"
    ''' <summary>
    ''' 'W'/'S' contracts, excluding those covering a card that also sits on an 'R'/'S' contract
    ''' with no card flagged 'Y'. DISTINCT is needed because the CTR1 join yields one row per
    ''' covered card.
    ''' </summary>
    Public frmAssistantTransfert_ReqSqlCS_Garantie As String = "SELECT DISTINCT OCTR.ContractID AS 'Contrat', GroupName as 'Groupe du client', OCTR.CstmrCode as 'Code Client', OCTR.CstmrName as 'Nom Client', OCTR.CntctCode as 'Contact', OCTR.Descriptio as 'Description', OCTR.StartDate as 'Du', OCTR.EndDate as 'Au' FROM OCTR inner join CTR1 ON CTR1.ContractID=OCTR.ContractID LEFT JOIN OCRD ON OCRD.CardCode=OCTR.CstmrCode LEFT JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode WHERE SrvcType='W' and OCTR.CntrcType='S' and CTR1.CONTRACTID not in(select OCTR.ContractID from CTR1 inner join OCTR on CTR1.ContractID=OCTR.ContractID WHERE SrvcType='W' and OCTR.CntrcType='S' and CTR1.InsId in(select INSID from CTR1 inner join OCTR on CTR1.ContractID=OCTR.ContractID WHERE SrvcType='R' and OCTR.CntrcType='S'  and OCTR.ContractID NOT IN (SELECT ContractID FROM CTR1 INNER JOIN OINS ON OINS.InsID=CTR1.InsID WHERE ISNULL(OINS.U_IXVINOR_DmdRestitu,'')='Y')))"

    Public frmAssistantTransfert_NumDoc As String
    Public frmAssistantTransfert_CardCode As String
    Public frmAssistantTransfert_TypeDocSource As String
    Public frmAssistantTransfert_NumOp As Integer

#Region "Formulaire"
    ''' <summary>
    ''' Routes UI events by event type and then by item UID; the resize and got-focus cases do
    ''' nothing.
    ''' </summary>
    Sub frmAssistantTransfert_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
            Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Select Case pEvent.ItemUID
                    Case "cTypeSelec"
                        ' Changing the selection type reloads the list; passing Nothing means no
                        ' column header was clicked.
                        frmAssistantTransfert_RefreshList(pFormUID, Nothing)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "gSelection"
                        frmAssistantTransfert_gSelection_ItemPressed(pFormUID, pEvent)
                    Case "gSelFe"
                        frmAssistantTransfert_gSelFE_ItemPressed(pFormUID, pEvent)
                    Case "bSuivant"
                        frmAssistantTransfert_bSuivant_Click(pFormUID)
                    Case "bCreerCh"
                        frmAssistantTransfert_bCreer_Click(pFormUID)
                    Case "bPrecedent"
                        frmAssistantTransfert_bPrecedent_Click(pFormUID)
                    Case "bfiltrer"
                        frmAssistantTransfert_bFiltre_Click(pFormUID, Nothing)
                    Case "bCreModDoc"
                        frmAssistantTransfert_bCreModDoc_Click(pFormUID)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                ' Option Strict Off lets the ItemEvent be converted implicitly to the
                ' choose-from-list event interface.
                Dim formEventChooseFromList As SAPbouiCOM.ChooseFromListEvent = pEvent
                Select Case formEventChooseFromList.ChooseFromListUID
                    Case "CFL_Client"
                        frmAssistantTransfert_CFL_Client_event(pFormUID, formEventChooseFromList)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                Select Case pEvent.ItemUID
                    Case "Nom"
                        ' Leaving the name field fills in the address, while leaving cardCode
                        ' reloads the delivery addresses.
                        frmAssistantTransfert_RenseigneAdresse(Nothing, pFormUID, Nothing)
                    Case "cardCode"
                        frmAssistantTransfert_LoadAdresseLiv(pFormUID)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                ' Double-clicking either grid acts like Suivant, but only once the button is
                ' enabled, which the gSelection handler controls.
                If pEvent.ItemUID = "gSelection" Then
                    If SBOForms.Item(pFormUID).Items.Item("bSuivant").Enabled Then frmAssistantTransfert_bSuivant_Click(pFormUID)
                End If
                If pEvent.ItemUID = "gSelFe" Then
                    If SBOForms.Item(pFormUID).Items.Item("bSuivant").Enabled Then frmAssistantTransfert_bSuivant_Click(pFormUID)
                End If
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Persists the form's layout settings under the "LocaOne" key when the form
                ' closes.
                SBOTools.FormSaveSettings("LocaOne", pFormUID, True, False)
        End Select

    End Sub
    Sub frmAssistantTransfert_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Dim oForm As SAPbouiCOM.Form = SBOForms.Item(pFormUID)
            Dim oGrid As SAPbouiCOM.Grid
            Dim clientInt As String

            oGrid = oForm.Items.Item("gSelection").Specific
            ' GetByKey loads the parameter record with key "1" into the table object, so the field
            ' read on the next line depends on this call coming first.
            SBOComp.UserTables.Item("IXVINOR_LocaOne_Params").GetByKey("1")

            clientInt = SBOComp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_ClientInt").Value.ToString

            ' Clicks on the row-selector column skip the row toggling but still run the enable and
            ' refresh logic below.
            If Not pEvent.ColUID = "RowsHeader" Then
                If pEvent.Row = -1 Then
                    ' Row -1 is a column-header click, so the list is rebuilt using the clicked
                    ' column's UID.
                    frmAssistantTransfert_RefreshList(pFormUID, pEvent.ColUID)
                Else
                    ' Clearing first makes this grid single-select: the clicked row is then no
                    ' longer selected, so it is added and becomes the only selected row.
                    oGrid.Rows.SelectedRows.Clear()

                    Dim selectionActive As Boolean
                    If oGrid.Rows.SelectedRows.Count < 1 Then
                        selectionActive = True
                    Else
                        selectionActive = True
                    End If

                    If selectionActive Then
                        If oGrid.Rows.IsSelected(pEvent.Row) = True Then
                            oGrid.Rows.SelectedRows.Remove(pEvent.Row)
                        Else
                            oGrid.Rows.SelectedRows.Add(pEvent.Row)
                        End If
                    End If
                End If
            End If

            If oGrid.Rows.SelectedRows.Count > 0 Then

                ' For forms of type IXVINOR_FAssTRFW, the customer-list filter and the cardCode
                ' enabling are both skipped.
                If Not oForm.TypeEx = "IXVINOR_FAssTRFW" Then
                    Dim Condition_Client As SAPbouiCOM.Conditions
                    Dim oCondition As SAPbouiCOM.Condition

                    ' A new, empty conditions collection is created and passed to CFL_Client
                    ' before being filled, so the Count checks below always take the Add branches.
                    Condition_Client = SBOApp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_Conditions)

                    SBOForms.Item(pFormUID).ChooseFromLists.Item("CFL_Client").SetConditions(Condition_Client)

                    If Condition_Client.Count = 0 Then
                        oCondition = Condition_Client.Add()
                    Else
                        oCondition = Condition_Client.Item(0)
                    End If

                    ' Condition 0 limits the list to business partners of type 'C'; the AND
                    ' relationship links it to the group condition.
                    oCondition.Alias = "CardType"
                    oCondition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                    oCondition.CondVal = "C"
                    oCondition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND

                    If Condition_Client.Count = 1 Then
                        oCondition = Condition_Client.Add()
                    Else
                        oCondition = Condition_Client.Item(1)
                    End If

                    oCondition.Alias = "groupCode"
                    oCondition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL

                    Dim oRecordSet As SAPbobsCOM.Recordset
                    oRecordSet = SBOComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    ' Resolves the clicked row's 'Groupe du client' name to its OCRG code. If no
                    ' group matches, the group condition is set to an empty value.
                    oRecordSet.DoQuery("SELECT GroupCode FROM OCRG WHERE GroupName='" & Objets.StrClean(oGrid.DataTable.GetValue("Groupe du client", oGrid.GetDataTableRowIndex(pEvent.Row))) & "'")
                    If Not oRecordSet.EoF Then
                        oCondition.CondVal = oRecordSet.Fields.Item("GroupCode").Value
                    Else
                        oCondition.CondVal = ""
                    End If

                    ' Pushes the two-condition filter to CFL_Client. Every new selection replaces
                    ' the filter set by the previous one.
                    SBOForms.Item(pFormUID).ChooseFromLists.Item("CFL_Client").SetConditions(Condition_Client)
                End If

                frmAssistantTransfert_LoadFE(pFormUID)

                ' Selection type "E" means the grid holds equipment rows, whose group is at column
                ' 8. Otherwise it holds contract rows, whose group is at column 1, matching the
                ' query layouts above.
                If CType(oForm.Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value = "E" Then
                    If Not oForm.TypeEx = "IXVINOR_FAssTRFW" Then
                        ' Comparison is made in upper case, so any casing of "0 - CLIENTS"
                        ' disables cardCode editing; any other group enables it.
                        If oGrid.DataTable.GetValue(8, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))).ToString.ToUpper = "0 - CLIENTS" Then
                            SBOApp.Forms.Item(pFormUID).Items.Item("cardCode").Enabled = False
                        Else
                            SBOApp.Forms.Item(pFormUID).Items.Item("cardCode").Enabled = True
                        End If
                    End If

                    ' The first row in selection order is mapped to its DataTable index before
                    ' loading, because grid row numbers and DataTable rows can differ.
                    frmAssistantTransfert_LoadDataFromFE(pFormUID, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))
                Else
                    If Not oForm.TypeEx = "IXVINOR_FAssTRFW" Then
                        If oGrid.DataTable.GetValue(1, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))).ToString.ToUpper = "0 - CLIENTS" Then
                            SBOApp.Forms.Item(pFormUID).Items.Item("cardCode").Enabled = False
                        Else
                            SBOApp.Forms.Item(pFormUID).Items.Item("cardCode").Enabled = True
                        End If
                    End If

                    frmAssistantTransfert_LoadDataFromCS(pFormUID, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))
                End If

                SBOForms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
            Else
                SBOForms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If

            ' Rebuilds the info text and shows the tInfos item only when that text is not empty.
            SBOApp.Forms.Item(pFormUID).Items.Item("tInfos").Specific.Value = Renseigne_tInfos(pFormUID)
            SBOApp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = Not SBOApp.Forms.Item(pFormUID).Items.Item("tInfos").Specific.Value = ""

        Catch ex As Exception
            ' Errors are reported on the status bar with their stack trace and are not rethrown,
            ' so the event carries on.
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' Handles clicks in the equipment grid: a plain click selects only the clicked row, and
    ''' Ctrl-click toggles that row while keeping the others selected. Header and row-selector
    ''' clicks change nothing.
    ''' </summary>
    Sub frmAssistantTransfert_gSelFE_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Dim oForm As SAPbouiCOM.Form = SBOForms.Item(pFormUID)
            Dim oGrid As SAPbouiCOM.Grid

            oGrid = oForm.Items.Item("gSelFe").Specific
            If Not pEvent.ColUID = "RowsHeader" Then
                If Not pEvent.Row = -1 Then
                    ' Without Ctrl the selection is cleared, so the toggle below always ends up
                    ' adding the clicked row.
                    If pEvent.Modifiers <> SAPbouiCOM.BoModifiersEnum.mt_CTRL Then
                        oGrid.Rows.SelectedRows.Clear()
                    End If
                    If oGrid.Rows.IsSelected(pEvent.Row) = True Then
                        oGrid.Rows.SelectedRows.Remove(pEvent.Row)
                    Else
                        oGrid.Rows.SelectedRows.Add(pEvent.Row)
                    End If
                End If
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_gSelFE_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
#End Region

End Module
