Partial Module frmAssistantProlongeContrat

    ''' <summary>
    ''' Opens a new extension wizard (frmAssPRL.srf) with the form type of the contract kind:
    ''' IXVINOR_FAssPRL (long-term rental), IXVINOR_FAssPRLC (short-term rental) or
    ''' IXVINOR_FAssPRLE (maintenance). LoadSelect lists the contracts of that type.
    ''' </summary>
    Public Sub frmAssistantProlongeContrat_Load(ByVal pTypeContrat As enTypeContrat)
        Dim FormUID As String
        Dim oForm As SAPbouiCOM.Form
        Dim oCombo As SAPbouiCOM.ComboBox

        Try
            If Not AssistantParamsOK() Then Exit Sub

            FormUID = "IXVINOR_FAsPRL" & IXVINOR_FAssPRL_Count.ToString
            IXVINOR_FAssPRL_Count += 1
            Select Case pTypeContrat
                Case enTypeContrat.LocationCourteDuree
                    oForm = ChargeAssistant("frmAssPRL.srf", FormUID, "IXVINOR_FAssPRLC", "Assistant de Prolongation de Location Ponctuelle")
                Case enTypeContrat.Entretien
                    oForm = ChargeAssistant("frmAssPRL.srf", FormUID, "IXVINOR_FAssPRLE", "Assistant de Prolongation de Contrat d'Entretien")
                Case Else
                    oForm = ChargeAssistant("frmAssPRL.srf", FormUID, "IXVINOR_FAssPRL")
            End Select

            ' Only active extension reasons are offered.
            SBOTools.UI.ComboBox.LoadValidValuesByXML(FormUID, "cMotif", "Select Code, Name from [@IXVINOR_LocaOne_MotPrl] where U_Actif='Y'", False)
            oCombo = oForm.Items.Item("cFrequUnit").Specific
            oCombo.ValidValues.Add("J", "Jour(s)")
            oCombo.ValidValues.Add("S", "Semaine(s)")
            oCombo.ValidValues.Add("M", "Mois(s)")
            oCombo.ValidValues.Add("A", "An(s)")

            frmAssistantProlongeContrat_LoadSelect(FormUID)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantProlongeContrat_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the contract list of the form's type, filtered on the serial number typed in
    ''' numserie and sorted on pOrderBy when given.
    ''' </summary>
    Public Sub frmAssistantProlongeContrat_bFiltre_Click(ByVal pFormUID As String, ByVal pOrderBy As String)
        Try
            Select Case SBOforms.Item(pFormUID).TypeEx
                Case "IXVINOR_FAssPRL"
                    ChargeListeFiltree(pFormUID, frmAssistantProlongeContrat_ReqSqlLD, "OCTR.ContractID", pOrderBy)
                Case "IXVINOR_FAssPRLE"
                    ChargeListeFiltree(pFormUID, frmAssistantProlongeContrat_ReqSqlCE, "OCTR.ContractID", pOrderBy)
                Case "IXVINOR_FAssPRLC"
                    ChargeListeFiltree(pFormUID, frmAssistantProlongeContrat_ReqSqlCD, "OCTR.ContractID", pOrderBy)
            End Select
        Catch excep As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantProlongeContrat_bFiltre_Click : " & excep.Message & " (Stacktrace=" & excep.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' Lists in gSelFE the cards of the selected contract, all selected: unselecting some of them
    ''' extends only those left selected, on a contract split from the original.
    ''' </summary>
    Public Sub frmAssistantProlongeContrat_LoadFE(ByVal pFormUID As String)
        Dim sboGrid As SAPbouiCOM.Grid

        Try
            sboGrid = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific
            ChargeFEContrat(pFormUID, "gSelFE", CInt(sboGrid.DataTable.GetValue(0, sboGrid.GetDataTableRowIndex(sboGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))))
        Catch excep As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantProlongeContrat_LoadFE : " & excep.Message & " (Stacktrace=" & excep.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

End Module
