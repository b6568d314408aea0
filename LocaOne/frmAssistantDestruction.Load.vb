Partial Module frmAssistantDestruction

    ''' <summary>
    ''' Opens a new destruction wizard (frmAssDES.srf): IXVINOR_FAssDES for the company's cards,
    ''' IXVINOR_FAssDESc for customers' cards. The type also picks the list and the validation.
    ''' </summary>
    Public Sub frmAssistantDestruction_Load(ByVal pTypeMateriel As enTypeMateriel)
        Dim FormUID As String
        Dim oForm As SAPbouiCOM.Form

        Try
            If Not AssistantParamsOK() Then Exit Sub

            FormUID = "IXVINOR_FAsDES" & IXVINOR_FAssDES_Count.ToString
            IXVINOR_FAssDES_Count += 1
            frmAssistantDestruction_TypeMateriel = pTypeMateriel
            If pTypeMateriel = enTypeMateriel.ParcClient Then
                oForm = ChargeAssistant("frmAssDES.srf", FormUID, "IXVINOR_FAssDESc", "Assistant de Destruction du Parc Client")
            Else
                oForm = ChargeAssistant("frmAssDES.srf", FormUID, "IXVINOR_FAssDES")
            End If

            oForm.DataSources.UserDataSources.Item("Date").Value = Format(Now, "ddMMyyyy")
            frmAssistantDestruction_LoadSelect(FormUID)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDestruction_Load : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", 20, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the card list of the current type, filtered on the serial number typed in numserie
    ''' and sorted on pOrderBy when given.
    ''' </summary>
    Sub frmAssistantDestruction_bFiltre_Click(ByVal pFormUID As String, ByVal pOrderBy As String)
        Try
            If frmAssistantDestruction_TypeMateriel = enTypeMateriel.ParcSociete Then
                ChargeListeFiltree(pFormUID, frmAssistantDestruction_ReqSql, "OINS.insID", pOrderBy)
            Else
                ChargeListeFiltree(pFormUID, frmAssistantDestruction_ParcClient_ReqSql, "OINS.insID", pOrderBy)
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDestruction_bFiltre_Click : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", 20, True)
        End Try
    End Sub

End Module
