Imports LorriNo

Partial Module frmAssistantRuptureContrat

    ''' <summary>
    ''' Opens a new termination wizard (frmAssRUPT.srf): type IXVINOR_FAssRUPT lists the long-term
    ''' rental contracts, IXVINOR_FAssRUPTE (Entretien) the maintenance contracts.
    ''' </summary>
    Public Sub frmAssistantRuptureContrat_Load(ByVal pTypeContrat As enTypeContrat)
        Dim FormUID As String
        Dim oForm As SAPbouiCOM.Form

        Try
            If Not AssistantParamsOK() Then Exit Sub

            FormUID = "IXVINOR_FAsRUPT" & MG2S_FAssRUPT_Count.ToString
            MG2S_FAssRUPT_Count += 1
            If pTypeContrat = enTypeContrat.Entretien Then
                oForm = ChargeAssistant("frmAssRUPT.srf", FormUID, "IXVINOR_FAssRUPTE", "Assistant de Rupture de Contrat d'Entretien")
            Else
                oForm = ChargeAssistant("frmAssRUPT.srf", FormUID, "IXVINOR_FAssRUPT")
            End If

            oForm.DataSources.UserDataSources.Item("Date").Value = Format(Now, "ddMMyyyy")
            ' Early termination starts unticked, so its penalty option and comment stay hidden.
            oForm.DataSources.UserDataSources.Item("AntRupt").ValueEx = "N"
            oForm.DataSources.UserDataSources.Item("WithPen").ValueEx = "N"
            oForm.Items.Item("chWithPen").Visible = False
            oForm.Items.Item("lAntDet").Visible = False
            oForm.Items.Item("tCommAnt").Visible = False
            frmAssistantRuptureContrat_LoadSelect(FormUID)
        Catch ex As Exception
            SetStatusBarMessage("LocaOne : frmAssistantRuptureContrat_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the contract list of the form's type, filtered on the serial number typed in
    ''' numserie and sorted on pOrderBy when given.
    ''' </summary>
    Public Sub frmAssistantRuptureContrat_bFiltre_Click(ByVal pFormUID As String, ByVal pOrderBy As String)
        Try
            If SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssRUPT" Then
                ChargeListeFiltree(pFormUID, frmAssistantRuptureContrat_ReqSql, "OCTR.ContractID", pOrderBy)
            Else
                ChargeListeFiltree(pFormUID, frmAssistantRuptureContratEntretien_ReqSql, "OCTR.ContractID", pOrderBy)
            End If
        Catch ex As Exception
            SetStatusBarMessage("LocaOne : frmAssistantRuptureContrat_bFiltre_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Moves to the next pane, showing the customer's specific conditions when leaving pane 1. On
    ''' the last pane ("Terminer") it asks for confirmation, then terminates the contract.
    ''' </summary>
    Public Sub frmAssistantRuptureContrat_bSuivant_Click(ByVal pFormUID As String)
        Dim oGrid As SAPbouiCOM.Grid

        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True
        If SBOforms.Item(pFormUID).PaneLevel = 1 Then
            ShowContratsConditionsSpecifics(frmAssistantRuptureContrat_CardCode)
        End If

        If SBOforms.Item(pFormUID).PaneLevel < frmAssistantRuptureContrat_NbEcran Then
            SBOforms.Item(pFormUID).PaneLevel += 1
            If SBOforms.Item(pFormUID).PaneLevel = frmAssistantRuptureContrat_NbEcran Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If
        Else
            oGrid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            ' MessageBox returns 1 for the first button, "Oui".
            If SBOapp.MessageBox("Confirmez-vous la rupture du contrat n°" & oGrid.DataTable.GetValue(0, oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString & " ?", 1, "Oui", "Non") = 1 Then
                frmAssistantRuptureContrat_Validation(pFormUID)
            End If
        End If
    End Sub

End Module
