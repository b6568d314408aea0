Partial Module frmAssistantTransfertDepot

    ''' <summary>
    ''' Reloads the card list: only the cards of the current branch chosen in cAgenceAct (all
    ''' cards when none is chosen) whose serial number contains the text of numserie, sorted on
    ''' pOrderBy (the title of a clicked column) when given.
    ''' </summary>
    ''' <param name="pFormUID">#Formulaire</param>
    ''' <param name="pOrderBy">Colonne de tri</param>
    Public Sub frmAssistantTransfertDepot_RefreshList(ByVal pFormUID As String, ByVal pOrderBy As String)
        Try
            ChargeListeFiltree(pFormUID, FiltreCles(frmAssistantTransfertDepot_ReqSql, "OINS.insID", "SELECT insID, U_IXVINOR_AgenceInt FROM OINS", SBOTools.GetValComboBox(pFormUID, "cAgenceAct"), True), "OINS.insID", pOrderBy)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfertDepot_RefreshList : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub

End Module
