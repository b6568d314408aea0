Partial Module frmAssistantRenouvellement

    ''' <summary>
    ''' Pane 1: lists in gSelCTR the active long-term rental contracts not yet renewed (U_SUIVIREN
    ''' other than "-"), sorted on pOrderBy (a column title). The DEAL renewal lists only the
    ''' contracts holding a committed card. Column 0 is the contract number.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_LoadTab1(ByVal pFormUID As String, ByVal pOrderBy As String)
        Dim lReq As String

        Try
            lReq = "SELECT OCTR.ContractID AS 'Contrat', OCTR.CstmrCode AS 'Code Client', OCTR.CstmrName AS 'Nom Client', OCTR.Descriptio AS 'Description', OCTR.StartDate AS 'Du', OCTR.EndDate AS 'Au' " &
                "FROM OCTR WHERE OCTR.SrvcType='R' AND OCTR.Status='A' AND OCTR.CntrcType='S' AND OCTR.U_TypeLoc='L' AND ISNULL(OCTR.U_IXVINOR_SUIVIREN,'')<>'-'"
            If SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssREND" Then
                lReq &= " AND OCTR.ContractID IN (SELECT CTR1.ContractID FROM CTR1 INNER JOIN OINS ON OINS.insID=CTR1.InsID WHERE ISNULL(OINS.U_IXVINOR_DEAL,'')<>'')"
            End If
            If pOrderBy <> "" Then lReq &= " ORDER BY [" & pOrderBy.Replace("]", "]]") & "]"
            CType(SBOforms.Item(pFormUID).Items.Item("gSelCTR").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(lReq)
            SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_LoadTab1 : " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Pane 2: lists in gSelection the new equipment of the source chosen in cTypeSelec: delivery
    ''' notes not yet put in service ("L"), equipment cards not in an active contract ("E") or
    ''' active contracts other than the renewed one ("C", customer in column 2). Column 0 is the
    ''' key and column 1 the number shown in the confirmation. tFiltre keeps the rows whose BL
    ''' number (L) or serial number (E, C) contains its text; pReinit (a new source) clears the
    ''' filter and names it in lNomFiltre. The sort is frmAssistantRenouvellement_ReqSql_OrderBy.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_LoadTab2(ByVal pFormUID As String, ByVal pReinit As Boolean)
        Dim oItems As SAPbouiCOM.Items
        Dim sType As String
        Dim sFiltre As String

        Try
            oItems = SBOforms.Item(pFormUID).Items
            sType = TypeSelection(pFormUID, pReinit)
            ' Nothing is listed until a source is chosen.
            If sType = "" Then Exit Sub
            sFiltre = SBOTools.GetValEditText(pFormUID, "tFiltre")

            Select Case sType
                Case "L"
                    frmAssistantRenouvellement_ReqSql = ReqBLNonMisEnService(sFiltre)
                Case "C"
                    frmAssistantRenouvellement_ReqSql = FiltreCles("SELECT OCTR.ContractID AS '#', OCTR.ContractID AS 'N° Contrat', OCTR.CstmrCode AS 'Code Client', OCTR.CstmrName AS 'Nom Client', OCTR.Descriptio AS 'Description', OCTR.StartDate AS 'Du', OCTR.EndDate AS 'Au' " &
                        "FROM OCTR WHERE OCTR.SrvcType='R' AND OCTR.Status='A' AND OCTR.CntrcType='S' AND OCTR.ContractID<>" & CInt(Val(SBOTools.GetValDataSource(pFormUID, "NumContrat", True))).ToString, "OCTR.ContractID", "SELECT ContractID, InternalSN FROM CTR1", sFiltre)
                Case Else
                    frmAssistantRenouvellement_ReqSql = FiltreCles("SELECT OINS.insID AS '#', OINS.internalSN AS 'N° de série', OINS.itemCode AS 'Code Article', OINS.itemName AS 'Description article', OINS.manufSN AS 'Num. série fabric.', OINS.customer AS 'Code Client', OINS.custmrName AS 'Nom Client' " &
                        "FROM OINS WHERE OINS.Status='A' AND OINS.insID NOT IN (SELECT CTR1.InsID FROM CTR1 INNER JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE OCTR.Status='A' AND OCTR.SrvcType='R' AND OCTR.CntrcType='S')", "OINS.insID", "SELECT insID, internalSN FROM OINS", sFiltre)
            End Select

            CType(oItems.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(frmAssistantRenouvellement_ReqSql & frmAssistantRenouvellement_ReqSql_OrderBy)
            ' The selection is lost, so Next waits for a new choice.
            oItems.Item("bSuivant").Enabled = False
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_LoadTab2 : " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Pane 3 of the DEAL renewal: one row per new card in gSelFE (column 0 the card), where
    ''' "Ancien équipement" is chosen among the cards of the renewed contract (NumContrat).
    ''' </summary>
    Public Sub frmAssistantRenouvellement_LoadTab3(ByVal pFormUID As String)
        Dim oGrid As SAPbouiCOM.Grid
        Dim oColonne As SAPbouiCOM.ComboBoxColumn
        Dim oRs As SAPbobsCOM.Recordset
        Dim sInsIDs As String = "-1"
        Dim iCode As Object

        Try
            SBOforms.Item(pFormUID).PaneLevel = 3
            For Each iCode In frmAssistantRenouvellement_colListeFE
                sInsIDs &= "," & CInt(iCode).ToString
            Next
            oGrid = SBOforms.Item(pFormUID).Items.Item("gSelFE").Specific
            oGrid.DataTable.ExecuteQuery("SELECT OINS.insID AS 'FE', OINS.internalSN AS 'Numéro de Série', OINS.itemCode AS 'Ref. Article', OINS.itemName AS 'Description', '' AS 'Ancien équipement' FROM OINS WHERE OINS.insID IN (" & sInsIDs & ")")

            oGrid.Columns.Item("Ancien équipement").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
            oColonne = oGrid.Columns.Item("Ancien équipement")
            oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRs.DoQuery("SELECT OINS.insID, OINS.internalSN FROM CTR1 INNER JOIN OINS ON OINS.insID=CTR1.InsID WHERE CTR1.ContractID=" & CInt(Val(SBOTools.GetValDataSource(pFormUID, "NumContrat", True))).ToString)
            While Not oRs.EoF
                oColonne.ValidValues.Add(oRs.Fields.Item(0).Value.ToString, oRs.Fields.Item(1).Value.ToString)
                oRs.MoveNext()
            End While
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_LoadTab3 : " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

End Module
