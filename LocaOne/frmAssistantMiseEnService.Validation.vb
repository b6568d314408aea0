' Validates a form by checking its second, third and fourth tabs in order, then runs one of three
' validation routines chosen by the value of the cTypeSelec combo box.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports ObsaTix.MG2S.Tools.Divers
Imports LorriNo
Imports MG2S_Waiter.Instance

Partial Module frmAssistantMiseEnService

#Region "Validation"
    Public Sub frmAssistantMiseEnService_Validation(ByVal pFormUID As String)
        Try
            ' The first check that returns False ends the sub, so no validation routine runs
            ' unless all three checks pass.
            If frmAssistantMiseEnService_VerifTab2(pFormUID) = False Then Exit Sub
            If frmAssistantMiseEnService_VerifTab3(pFormUID) = False Then Exit Sub
            If frmAssistantMiseEnService_VerifTab4(pFormUID) = False Then Exit Sub

            ' Any value other than L, E or G matches no case, and nothing more happens.
            Select Case CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value
                Case "L"
                    frmAssistantMiseEnService_ValidationBL(pFormUID)
                Case "E"
                    frmAssistantMiseEnService_ValidationFE(pFormUID)
                Case "G"
                    frmAssistantMiseEnService_ValidationCS(pFormUID)
            End Select
        Catch ex As Exception
            ' Errors are shown on the status bar with the message and stack trace and are not
            ' rethrown.
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_Validation : " + ex.Message + vbCrLf + ex.StackTrace, CType(20, SAPbouiCOM.BoMessageTime), True)
        End Try
    End Sub
#End Region

End Module
