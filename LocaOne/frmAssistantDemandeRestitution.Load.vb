Partial Module frmAssistantDemandeRestitution

    ''' <summary>
    ''' Opens a new return-request wizard (frmAssRES.srf) for long-term rental: cards ("E") or
    ''' contracts ("C"), then the cards of the chosen contract.
    ''' </summary>
    Public Sub frmAssistantDemandeRestitution_Load(ByVal pTypeContrat As enTypeContrat)
        Dim FormUID As String
        Dim oForm As SAPbouiCOM.Form
        Dim oCombo As SAPbouiCOM.ComboBox

        Try
            If Not AssistantParamsOK() Then Exit Sub

            FormUID = "IXVINOR_FAsRES" & IXVINOR_FAssREST_Count.ToString
            IXVINOR_FAssREST_Count += 1
            oForm = ChargeAssistant("frmAssRES.srf", FormUID)

            oForm.DataSources.UserDataSources.Item("RestDate").Value = Format(Now, "ddMMyyyy")
            oCombo = oForm.Items.Item("cTypeSelec").Specific
            oCombo.ValidValues.Add("E", "Fiche Equipement")
            oCombo.ValidValues.Add("C", "Contrat de service")
            oCombo.Select("C", SAPbouiCOM.BoSearchKey.psk_ByValue)
            frmAssistantDemandeRestitution_RefreshList(FormUID, Nothing)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDemandeRestitution_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the card or contract list chosen in cTypeSelec, filtered on the serial number typed
    ''' in numserie and sorted on pOrderBy when given.
    ''' </summary>
    Public Sub frmAssistantDemandeRestitution_RefreshList(ByVal pFormUID As String, ByVal pOrderBy As String)
        Try
            If CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value = "E" Then
                ChargeListeFiltree(pFormUID, frmAssistantDemandeRestitution_ReqSqlFE, "OINS.insID", pOrderBy)
            Else
                ChargeListeFiltree(pFormUID, frmAssistantDemandeRestitution_ReqSqlCS, "OCTR.ContractID", pOrderBy)
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDemandeRestitution_RefreshList : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' In contract mode, lists in gSelFe the cards of the selected contract not yet asked back,
    ''' all selected. In card mode gSelFe is emptied, so the card pane is skipped.
    ''' </summary>
    Public Sub frmAssistantDemandeRestitution_LoadFE(ByVal pFormUID As String)
        Dim Grid As SAPbouiCOM.Grid
        Dim ContractID As Integer = -1

        Try
            Grid = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific
            If CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value <> "E" Then
                ContractID = CInt(Grid.DataTable.GetValue(0, Grid.GetDataTableRowIndex(Grid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))))
            End If
            ChargeFEContrat(pFormUID, "gSelFe", ContractID, " AND ISNULL(OINS.U_IXVINOR_DmdRestitu,'')<>'Y'")
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDemandeRestitution_LoadFE : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

End Module
