Partial Module frmAssistantTransfert

    Public IXVINOR_FAssTRF_Count As Integer

    ''' <summary>
    ''' Opens a new transfer wizard (frmAssTRF.srf) with the form type of the contract kind:
    ''' IXVINOR_FAssTRF (long-term rental, cards or contracts), IXVINOR_FAssTRFE (maintenance
    ''' contracts) or IXVINOR_FAssTRFW (warranty, cards or contracts).
    ''' </summary>
    Public Sub frmAssistantTransfert_Load(ByVal pTypeContrat As enTypeContrat)
        Dim FormUID As String
        Dim oForm As SAPbouiCOM.Form
        Dim oCombo As SAPbouiCOM.ComboBox

        Try
            If Not AssistantParamsOK() Then Exit Sub

            ' IXVINOR_FAsTRF<n> is taken by the depot transfer wizard.
            FormUID = "IXVINOR_FAsTRA" & IXVINOR_FAssTRF_Count.ToString
            IXVINOR_FAssTRF_Count += 1
            Select Case pTypeContrat
                Case enTypeContrat.Garantie
                    oForm = ChargeAssistant("frmAssTRF.srf", FormUID, "IXVINOR_FAssTRFW", "Assistant de Transfert de Garantie")
                Case enTypeContrat.Entretien
                    oForm = ChargeAssistant("frmAssTRF.srf", FormUID, "IXVINOR_FAssTRFE", "Assistant de Transfert de Contrat d'Entretien")
                Case Else
                    oForm = ChargeAssistant("frmAssTRF.srf", FormUID, "IXVINOR_FAssTRF")
            End Select

            ' A maintenance transfer moves whole contracts only.
            oCombo = oForm.Items.Item("cTypeSelec").Specific
            If pTypeContrat <> enTypeContrat.Entretien Then oCombo.ValidValues.Add("E", "Fiche Equipement")
            oCombo.ValidValues.Add("C", "Contrat de service")
            oCombo.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)

            ' The union adds an empty-code "Aucun" row so that no market can be chosen.
            SBOTools.UI.ComboBox.LoadValidValuesByInLine(oForm.Items.Item("cMarche").Specific, "Select Code, Name from [@MARCHE] union SELECT '' , 'Aucun' ", False)
            oForm.DataSources.UserDataSources.Item("DateTRF").Value = Format(Now, "ddMMyyyy")
            ' A site can be created once a customer is chosen.
            oForm.Items.Item("bCreerCh").Enabled = False
            frmAssistantTransfert_RefreshList(FormUID, Nothing)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the card or contract list of the form's type and of cTypeSelec, filtered on the
    ''' serial number typed in numserie and sorted on pOrderBy when given.
    ''' </summary>
    Public Sub frmAssistantTransfert_RefreshList(ByVal pFormUID As String, ByVal pOrderBy As String)
        Dim bFE As Boolean

        Try
            bFE = (CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value = "E")
            Select Case SBOforms.Item(pFormUID).TypeEx
                Case "IXVINOR_FAssTRFW"
                    If bFE Then
                        ChargeListeFiltree(pFormUID, frmAssistantTransfert_ReqSqlFE_Garantie, "OINS.insID", pOrderBy)
                    Else
                        ChargeListeFiltree(pFormUID, frmAssistantTransfert_ReqSqlCS_Garantie, "OCTR.ContractID", pOrderBy)
                    End If
                Case "IXVINOR_FAssTRFE"
                    ChargeListeFiltree(pFormUID, frmAssistantTransfert_ReqSqlCS_Entretien, "OCTR.ContractID", pOrderBy)
                Case Else
                    If bFE Then
                        ChargeListeFiltree(pFormUID, frmAssistantTransfert_ReqSqlFE, "OINS.insID", pOrderBy)
                    Else
                        ChargeListeFiltree(pFormUID, frmAssistantTransfert_ReqSqlCS, "OCTR.ContractID", pOrderBy)
                    End If
            End Select
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_RefreshList : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' In contract mode, lists in gSelFe the cards of the selected contract, all selected:
    ''' unselecting some moves only those left selected, on a contract split from the original. In
    ''' card mode gSelFe is emptied, so the card pane is skipped.
    ''' </summary>
    Public Sub frmAssistantTransfert_LoadFE(ByVal pFormUID As String)
        Dim oGrid As SAPbouiCOM.Grid
        Dim ContractID As Integer = -1

        Try
            oGrid = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific
            If CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value <> "E" Then
                ContractID = CInt(oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
            End If
            ChargeFEContrat(pFormUID, "gSelFe", ContractID)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_LoadFE : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

End Module
