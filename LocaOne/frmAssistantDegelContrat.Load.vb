Imports LorriNo

Partial Module frmAssistantDegelContrat

    ''' <summary>
    ''' Opens a new unfreeze wizard (frmAssDGEL.srf) on the list of frozen contracts.
    ''' </summary>
    Public Sub frmAssistantDegelContrat_Load()
        Dim FormUID As String
        Dim oForm As SAPbouiCOM.Form

        Try
            If Not AssistantParamsOK() Then Exit Sub

            FormUID = "IXVINOR_FAsDGEL" & IXVINOR_FAssDegel_Count.ToString
            IXVINOR_FAssDegel_Count += 1
            oForm = ChargeAssistant("frmAssDGEL.srf", FormUID)

            oForm.DataSources.UserDataSources.Item("Date").Value = Format(Now, "ddMMyyyy")
            ' The union adds an empty-code "Aucun" row so that no market can be chosen.
            SBOTools.UI.ComboBox.LoadValidValuesByInLine(oForm.Items.Item("cMarche").Specific, "Select Code, Name from [@MARCHE] union SELECT '' , 'Aucun' ", False)
            ' The delivery addresses are offered once a customer is chosen.
            oForm.Items.Item("cAgence").Enabled = False
            oForm.Items.Item("tNom").Enabled = False
            frmAssistantDegelContrat_LoadSelect(FormUID)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDegelContrat_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the frozen contract list, filtered on the serial number typed in numserie and
    ''' sorted on pOrderBy when given.
    ''' </summary>
    Public Sub frmAssistantDegelContrat_bFiltre_Click(ByVal pFormUID As String, ByVal pOrderBy As String)
        Try
            ChargeListeFiltree(pFormUID, frmAssistantDegelContrat_ReqSql, "OCTR.ContractID", pOrderBy)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDegelContrat_bFiltre_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

End Module
