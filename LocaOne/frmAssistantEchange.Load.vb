Partial Module frmAssistantEchange

    ''' <summary>
    ''' Opens a new exchange wizard (frmAssECH.srf): gSel1 lists the rented cards to replace, gSel2
    ''' the cards that can replace them. The single pane validates at once ("Terminer").
    ''' </summary>
    Public Sub frmAssistantEchange_Load()
        Dim FormUID As String
        Dim oForm As SAPbouiCOM.Form

        Try
            If Not AssistantParamsOK() Then Exit Sub

            FormUID = "IXVINOR_FAsECH" & MG2S_FAssECH_Count.ToString
            MG2S_FAssECH_Count += 1
            oForm = ChargeAssistant("frmAssECH.srf", FormUID)

            CType(oForm.Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            oForm.DataSources.UserDataSources.Item("Date").Value = Format(Now, "ddMMyyyy")
            ' The replaced card and its warranty contract go to the internal customer.
            SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").GetByKey("1")
            frmAssistantEchange_ClientInt = Trim(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_ClientInt").Value.ToString)
            loadAgence(FormUID, "cAgenceInt")
            frmAssistantEchange_RefreshgSel(FormUID, 1)
            frmAssistantEchange_RefreshgSel(FormUID, 2)
        Catch ex As Exception
            SetStatusBarMessage("LocaOne : frmAssistantEchange_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads grid gSel1 or gSel2 (pNumGrille 1 or 2) with the cards whose serial number contains
    ''' the text of numserie1 or numserie2, sorted on the grid's sort column in its direction. The
    ''' grid's selection is lost, so Next waits for a new choice.
    ''' </summary>
    Public Sub frmAssistantEchange_RefreshgSel(ByVal pFormUID As String, ByVal pNumGrille As Integer)
        Dim lReq As String
        Dim lOrderBy As String
        Dim lDesc As Boolean

        Try
            If pNumGrille = 1 Then
                lReq = frmAssistantEchange_ReqSql1
                lOrderBy = frmAssistantEchange_gSel1_OrderBy
                lDesc = frmAssistantEchange_gSel1_SensOrderBy
            Else
                lReq = frmAssistantEchange_ReqSql2
                lOrderBy = frmAssistantEchange_gSel2_OrderBy
                lDesc = frmAssistantEchange_gSel2_SensOrderBy
            End If

            lReq = FiltreCles(lReq, "OINS.insID", "SELECT insID, internalSN FROM OINS", SBOTools.GetValEditText(pFormUID, "numserie" & pNumGrille.ToString))
            ' A second click on the same title reverses the order.
            If lOrderBy <> "" Then lReq &= " ORDER BY [" & lOrderBy.Replace("]", "]]") & "]" & IIf(lDesc, " DESC", "")
            CType(SBOforms.Item(pFormUID).Items.Item("gSel" & pNumGrille.ToString).Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(lReq)
            SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
        Catch ex As Exception
            SetStatusBarMessage("LocaOne : frmAssistantEchange_RefreshgSel : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

End Module
