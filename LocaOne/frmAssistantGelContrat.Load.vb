Imports LorriNo

Partial Module frmAssistantGelContrat

    ''' <summary>
    ''' Opens a new freeze wizard (frmAssGEL.srf) on the list of active long-term rental contracts.
    ''' </summary>
    Public Sub frmAssistantGelContrat_Load()
        Dim FormUID As String
        Dim oForm As SAPbouiCOM.Form

        Try
            If Not AssistantParamsOK() Then Exit Sub

            FormUID = "IXVINOR_FAsGEL" & IXVINOR_FAssGEL_Count.ToString
            IXVINOR_FAssGEL_Count += 1
            oForm = ChargeAssistant("frmAssGEL.srf", FormUID)

            ' The operation date defaults to today.
            oForm.DataSources.UserDataSources.Item("Date").Value = Format(Now, "ddMMyyyy")
            frmAssistantGelContrat_LoadSelect(FormUID)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantGelContrat_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the contract list, filtered on the serial number typed in numserie and sorted on
    ''' pOrderBy (the title of a clicked column) when given.
    ''' </summary>
    Public Sub frmAssistantGelContrat_bFiltre_Click(ByVal pFormUID As String, ByVal pOrderBy As String)
        Try
            ChargeListeFiltree(pFormUID, frmAssistantGelContrat_ReqSql, "OCTR.ContractID", pOrderBy)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantGelContrat_bFiltre_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

End Module
