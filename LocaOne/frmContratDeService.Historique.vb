Partial Module frmContratDeService

    ''' <summary>
    ''' Fills the history grid (IXVINOR_GHis, pane 9) with the documents generated for the
    ''' contract shown (item 10): orders, deliveries, invoices and drafts whose
    ''' U_IXVINOR_ContractID is that contract, with their billed period, oldest first. A contract
    ''' not yet saved shows an empty grid.
    ''' </summary>
    Sub GridHisto_LoadData(ByVal pFormUID As String)
        Dim vForm As SAPbouiCOM.Form
        Dim gridHis As SAPbouiCOM.Grid
        Dim sContrat As String

        Try
            vForm = SBOapp.Forms.Item(pFormUID)
            gridHis = vForm.Items.Item("IXVINOR_GHis").Specific
            sContrat = "'" & CInt(Val(CType(vForm.Items.Item("10").Specific, SAPbouiCOM.EditText).Value)).ToString & "'"

            gridHis.DataTable.ExecuteQuery("SELECT 'Commande' AS 'Type', DocEntry AS '#', DocNum AS 'N° Document', DocDate AS 'Date', U_IXVINOR_DebPer AS 'Début période', U_IXVINOR_FinPer AS 'Fin période', DocTotal AS 'Total' FROM ORDR WHERE U_IXVINOR_ContractID=" & sContrat &
                " UNION ALL SELECT 'Livraison', DocEntry, DocNum, DocDate, U_IXVINOR_DebPer, U_IXVINOR_FinPer, DocTotal FROM ODLN WHERE U_IXVINOR_ContractID=" & sContrat &
                " UNION ALL SELECT 'Facture', DocEntry, DocNum, DocDate, U_IXVINOR_DebPer, U_IXVINOR_FinPer, DocTotal FROM OINV WHERE U_IXVINOR_ContractID=" & sContrat &
                " UNION ALL SELECT 'Brouillon', DocEntry, DocNum, DocDate, U_IXVINOR_DebPer, U_IXVINOR_FinPer, DocTotal FROM ODRF WHERE U_IXVINOR_ContractID=" & sContrat &
                " ORDER BY 4, 2")
            ' The arrow of the number column opens the document (ContratDeService_LoadDocOfHisto)
            ' (an EditTextColumn; reached late-bound).
            Dim oColonne As Object = gridHis.Columns.Item("N° Document")
            oColonne.LinkedObjectType = "17"

        Catch ex As System.Exception
            SBOTools.StatusBarSetText("LocaOne : GridHisto_LoadData : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")
        End Try

    End Sub

    ''' <summary>
    ''' Opens the document of the clicked history row: the order, delivery or invoice form (menus
    ''' 2050, 2051, 2053) in find mode on its number. The standard link is then cancelled. A draft
    ''' keeps the standard handling.
    ''' </summary>
    Sub ContratDeService_LoadDocOfHisto(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Dim gridHis As SAPbouiCOM.Grid
        Dim vForm As SAPbouiCOM.Form = Nothing
        Dim sMenu As String

        Try
            gridHis = SBOapp.Forms.Item(pFormUID).Items.Item("IXVINOR_GHis").Specific
            Select Case gridHis.DataTable.GetValue("Type", gridHis.GetDataTableRowIndex(pEvent.Row)).ToString
                Case "Commande" : sMenu = "2050"
                Case "Livraison" : sMenu = "2051"
                Case "Facture" : sMenu = "2053"
                Case Else : Exit Sub
            End Select

            SBOapp.ActivateMenuItem(sMenu)
            vForm = SBOforms.ActiveForm
            vForm.Freeze(True)
            vForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
            CType(vForm.Items.Item("8").Specific, SAPbouiCOM.EditText).Value = gridHis.DataTable.GetValue("N° Document", gridHis.GetDataTableRowIndex(pEvent.Row)).ToString
            vForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            vForm.Freeze(False)
            pBubbleEvent = False
        Catch ex As System.Exception
            SBOTools.StatusBarSetText("LocaOne : ContratDeService_LoadDocOfHisto : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")
            If vForm IsNot Nothing Then vForm.Freeze(False)
        End Try

    End Sub

End Module
