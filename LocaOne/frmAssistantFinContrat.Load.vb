Partial Module frmAssistantFinContrat

    '*************************************************************************
    'Type               : Procédure
    'Nom                : frmAssistantFinContrat_Load
    'Description        : Ouvre l'assistant de fin de contrat (frmAssFIN.srf)
    '*************************************************************************
    Public Sub frmAssistantFinContrat_Load()
        Dim FormUID As String
        Dim oForm As SAPbouiCOM.Form

        Try
            If Not AssistantParamsOK() Then Exit Sub

            FormUID = "IXVINOR_FAsFIN" & IXVINOR_FAssFIN_Count.ToString
            IXVINOR_FAssFIN_Count += 1
            oForm = ChargeAssistant("frmAssFIN.srf", FormUID)

            ' The wizard has a single pane, so Next validates at once.
            CType(oForm.Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            oForm.DataSources.UserDataSources.Item("Date").Value = Format(Now, "ddMMyyyy")
            frmAssistantFinContrat_LoadSelect(FormUID)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantFinContrat_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    '*************************************************************************
    'Type               : Procédure
    'Nom                : frmAssistantFinContrat_bFiltre_Click
    'Description        : Recharge les contrats filtrés sur le n° de série (numserie), triés
    '                     sur la colonne cliquée (pOrderBy)
    '*************************************************************************
    Public Sub frmAssistantFinContrat_bFiltre_Click(ByVal pFormUID As String, ByVal pOrderBy As String)
        Try
            ChargeListeFiltree(pFormUID, frmAssistantFinContrat_ReqSql, "OCTR.ContractID", pOrderBy)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantFinContrat_bFiltre_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

End Module
