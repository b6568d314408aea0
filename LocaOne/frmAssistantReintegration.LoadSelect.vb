Partial Module frmAssistantReintegration

    ''' <summary>
    ''' Loads the list of the type chosen in cTypeObjet: long-term rental contracts (CS: column 0
    ''' contract, 1 customer) or their cards (FE: column 0 card, 1 serial number, 2 customer) that
    ''' are still at a customer other than the internal one. The internal branches are loaded too.
    ''' </summary>
    Public Sub frmAssistantReintegration_LoadSelect(ByVal pFormUID As String)
        Try
            If CType(SBOforms.Item(pFormUID).Items.Item("cTypeObjet").Specific, SAPbouiCOM.ComboBox).Selected.Value = "FE" Then
                frmAssistantReintegration_ReqSql = "SELECT DISTINCT OINS.insID AS 'FE', OINS.internalSN AS 'Numero de série', OINS.customer AS 'Code Client', OINS.custmrName AS 'Nom Client', OINS.itemCode AS 'Code Article', OINS.itemName AS 'Description article', OINS.instLction AS 'Lieu d''installation' " &
                    "FROM OINS INNER JOIN CTR1 ON CTR1.InsID=OINS.InsID INNER JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE OINS.Status='A' AND OCTR.SrvcType='R' AND OCTR.U_TypeLoc='L' AND OINS.customer NOT IN (SELECT U_ClientInt FROM [@IXVINOR_LOCAONE_PARAMS])"
            Else
                frmAssistantReintegration_ReqSql = "SELECT ContractID AS 'Contrat', CstmrCode AS 'Code Client', CstmrName AS 'Nom Client', CntctCode AS 'Contact', Descriptio AS 'Description', StartDate AS 'Du', EndDate AS 'Au' " &
                    "FROM OCTR WHERE SrvcType='R' AND CntrcType='S' AND OCTR.U_TypeLoc='L' AND Status IN ('A','T') AND OCTR.ContractID IN (SELECT CTR1.ContractID FROM CTR1 INNER JOIN OINS ON OINS.insID=CTR1.InsID WHERE OINS.customer NOT IN (SELECT U_ClientInt FROM [@IXVINOR_LOCAONE_PARAMS]))"
            End If
            frmAssistantReintegration_bFiltre_Click(pFormUID, Nothing)
            loadAgence(pFormUID, "cAgenceInt")
        Catch ex As Exception
            LorriNo.SBOTools.SetStatusBarMessage("LocaOne : frmAssistantReintegration_LoadSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the list of the current type, filtered on the serial number typed in numserie and
    ''' sorted on pOrderBy when given.
    ''' </summary>
    Public Sub frmAssistantReintegration_bFiltre_Click(ByVal pFormUID As String, ByVal pOrderBy As String)
        Try
            If CType(SBOforms.Item(pFormUID).Items.Item("cTypeObjet").Specific, SAPbouiCOM.ComboBox).Selected.Value = "FE" Then
                ChargeListeFiltree(pFormUID, frmAssistantReintegration_ReqSql, "OINS.insID", pOrderBy)
            Else
                ChargeListeFiltree(pFormUID, frmAssistantReintegration_ReqSql, "OCTR.ContractID", pOrderBy)
            End If
        Catch ex As Exception
            LorriNo.SBOTools.SetStatusBarMessage("LocaOne : frmAssistantReintegration_bFiltre_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

End Module
