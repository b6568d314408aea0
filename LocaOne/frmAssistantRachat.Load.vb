Partial Module frmAssistantRachat

    ''' <summary>
    ''' Opens a new buy-back wizard (frmAssRAC.srf): pane 1 lists the financed cards, pane 2 the
    ''' purchase documents of the chosen card.
    ''' </summary>
    Public Sub frmAssistantRachat_Load()
        Dim FormUID As String

        Try
            If Not AssistantParamsOK() Then Exit Sub

            FormUID = "IXVINOR_FAsRAC" & IXVINOR_FAssMES_Count.ToString
            IXVINOR_FAssMES_Count += 1
            ChargeAssistant("frmAssRAC.srf", FormUID)
            frmAssistantRachat_bFiltre_Click(FormUID, Nothing)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRachat_Load : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the card list, filtered on the serial number typed in numserie and sorted on
    ''' pOrderBy when given.
    ''' </summary>
    Public Sub frmAssistantRachat_bFiltre_Click(pFormUID As String, pOrderBy As String)
        Try
            ChargeListeFiltree(pFormUID, frmAssistantRachat_ReqSql, "OINS.insID", pOrderBy)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRachat_bFiltre_Click : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' A click on a document row selects that row alone; "Terminer" is enabled only while a
    ''' document is selected. Clicks on titles and on the row header change nothing.
    ''' </summary>
    Public Sub frmAssistantRachat_gSelDoc_ItemPressed(pFormUID As String, pEvent As SAPbouiCOM.ItemEvent)
        Dim _Grid As SAPbouiCOM.Grid

        Try
            _Grid = DirectCast(SBOforms.Item(pFormUID).Items.Item("gSelDoc").Specific, SAPbouiCOM.Grid)
            If pEvent.ColUID <> "RowsHeader" AndAlso pEvent.Row <> -1 Then
                _Grid.Rows.SelectedRows.Clear()
                _Grid.Rows.SelectedRows.Add(pEvent.Row)
            End If
            SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = (_Grid.Rows.SelectedRows.Count > 0)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRachat_gSelDoc_ItemPressed : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the purchase documents of the selected card's serial number: goods receipts ("BL",
    ''' opened through menu 2306) and supplier invoices ("FA"), found through their line field
    ''' U_IXVINOR_Serial or the serial number transactions (SRI1 base types 20 and 18). The
    ''' validation reads column 1 (type), 2 (number), 3 (supplier), 5 (date) and 8 (serial number,
    ''' compared with the card's).
    ''' </summary>
    Public Sub frmAssistantRachat_gSelDoc_LoadDoc(pFormUID As String)
        Dim _Grid As SAPbouiCOM.Grid
        Dim _InsID As String

        Try
            _Grid = DirectCast(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)
            _InsID = CInt(_Grid.DataTable.GetValue(0, _Grid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString

            frmAssistantRachat_CurSqlDocuments = "SELECT T0.DocEntry AS '#', 'BL' AS 'Type', T0.DocNum AS 'N° Document', T0.CardName AS 'Fournisseur', T0.CardCode AS 'Code Fournisseur', T0.DocDate AS 'Date', T1.ItemCode AS 'Code Article', T1.WhsCode AS 'Magasin', OINS.internalSN AS 'Numero de série' " &
                "FROM OPDN T0 INNER JOIN PDN1 T1 ON T1.DocEntry=T0.DocEntry INNER JOIN OINS ON OINS.internalSN=T1.U_IXVINOR_Serial WHERE OINS.insID=" & _InsID &
                " UNION SELECT T0.DocEntry, 'FA', T0.DocNum, T0.CardName, T0.CardCode, T0.DocDate, T1.ItemCode, T1.WhsCode, OINS.internalSN " &
                "FROM OPCH T0 INNER JOIN PCH1 T1 ON T1.DocEntry=T0.DocEntry INNER JOIN OINS ON OINS.internalSN=T1.U_IXVINOR_Serial WHERE OINS.insID=" & _InsID &
                " UNION SELECT SRI1.BaseEntry, CASE SRI1.BaseType WHEN 20 THEN 'BL' ELSE 'FA' END, SRI1.BaseNum, SRI1.CardName, SRI1.CardCode, SRI1.DocDate, SRI1.ItemCode, SRI1.WhsCode, OINS.internalSN " &
                "FROM SRI1 INNER JOIN OSRI ON OSRI.SysSerial=SRI1.SysSerial AND OSRI.ItemCode=SRI1.ItemCode INNER JOIN OINS ON OINS.internalSN=OSRI.IntrSerial AND OINS.itemCode=OSRI.ItemCode WHERE SRI1.BaseType IN (18,20) AND OINS.insID=" & _InsID
            DirectCast(SBOforms.Item(pFormUID).Items.Item("gSelDoc").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(frmAssistantRachat_CurSqlDocuments)
            ' The arrow of the # column opens the supplier invoice of an "FA" row; a "BL" row's is
            ' taken by frmAssistantRachat_LoadDocumentPage (an EditTextColumn; reached late-bound).
            Dim oColonne As Object = DirectCast(SBOforms.Item(pFormUID).Items.Item("gSelDoc").Specific, SAPbouiCOM.Grid).Columns.Item("#")
            oColonne.LinkedObjectType = "18"
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRachat_gSelDoc_LoadDoc : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

End Module
