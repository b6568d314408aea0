' Event handlers for a multi-pane transfer wizard form that selects equipment serial numbers or
' service contracts and moves them to a customer. Next and Previous move between panes, skipping
' pane 2 when the "gSelFe" grid is empty or has a single row, and the final Next asks for
' confirmation before calling frmAssistantTransfert_Validation. The other handlers pick the
' customer through a choose-from-list, open the site or service contract forms, refill the
' document series combo, and recompute the end date from a contract template's duration. Each
' handler looks the form up again by pFormUID, so pane level, data sources and item states are the
' only shared state.
Imports ObsaTix
Imports LorriNo

Partial Module frmAssistantTransfert

#Region "Event Item"

    Public Sub frmAssistantTransfert_bSuivant_Click(ByVal pFormUID As String)
        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True

        Dim oGridClt As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelFe").Specific

        ' This runs before the pane level changes, so it only fires when the user clicks Next
        ' while already on pane 3, that is, on "Terminer".
        If SBOforms.Item(pFormUID).PaneLevel = 3 Then
            ShowContratsConditionsSpecifics(SBOapp.Forms.Item(pFormUID).Items.Item("cardCode").Specific.Value)
        End If

        If SBOforms.Item(pFormUID).PaneLevel < 3 Then
            ' --- Saisie non obligatoire
            If oGridClt.DataTable.GetValue(0, 0).ToString = "" OrElse oGridClt.DataTable.Rows.Count = 1 Then
                SBOforms.Item(pFormUID).PaneLevel = SBOforms.Item(pFormUID).PaneLevel + 2
            Else
                ' --- Saisie obligatoire
                If oGridClt.Rows.SelectedRows.Count = 0 And SBOforms.Item(pFormUID).PaneLevel = 2 Then
                    SBOapp.MessageBox("Veuillez sélectionner au moins une fiche équipement à transférer", 1, "Ok", "", "")
                    Exit Sub
                Else
                    SBOforms.Item(pFormUID).PaneLevel = SBOforms.Item(pFormUID).PaneLevel + 1
                End If
            End If

            ' Reaching pane 3 by either path relabels Next as "Terminer", and bPrecedent_Click
            ' sets it back to "Suivant".
            If SBOforms.Item(pFormUID).PaneLevel = 3 Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If
        Else
            ' --- --- --- --- --- --- ---
            ' --- VALIDATION --- --- --- 
            ' --- --- --- --- --- --- ---
            Dim strMsgDeb As String
            ' Selection type "E" lists serial numbers from column 3 of gSelection; any other value
            ' lists contract numbers from column 0.
            If CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value = "E" Then
                strMsgDeb = "Confirmez-vous le transfert du numero de série "
                Dim oGridEqu As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
                Dim oSelectedRows As SAPbouiCOM.SelectedRows = oGridEqu.Rows.SelectedRows
                Dim nbrLines As Integer = oSelectedRows.Count
                Dim i As Integer = 0
                While i < nbrLines
                    ' Each value is followed by ", ", and the trailing two characters are cut
                    ' afterwards, so selected A1 and B2 give "... série A1, B2 ?".
                    strMsgDeb &= oGridEqu.DataTable.GetValue(3, oSelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString & ", "
                    i = i + 1
                End While
                strMsgDeb = strMsgDeb.Substring(0, strMsgDeb.Length - 2) & " ?"
            Else ' Contrats
                strMsgDeb = "Confirmez-vous le transfert du contrat de service n° "
                Dim oGridEqu As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific

                Dim oSelectedRows As SAPbouiCOM.SelectedRows = oGridEqu.Rows.SelectedRows
                Dim oSelectedRowsClt As SAPbouiCOM.SelectedRows = oGridClt.Rows.SelectedRows

                Dim nbrLines As Integer = oSelectedRows.Count
                Dim i As Integer = 0
                While i < nbrLines
                    strMsgDeb &= oGridEqu.DataTable.GetValue(0, oSelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString & ", "
                    i = i + 1
                End While

                ' The equipment list is added only when some but not all gSelFe rows are selected,
                ' giving for example "... n° 12 (équipements S1, S2 uniquement) ?"; selecting none
                ' or all shows the contract numbers alone.
                If oSelectedRowsClt.Count > 0 AndAlso oSelectedRowsClt.Count <> oGridClt.Rows.Count Then
                    strMsgDeb = strMsgDeb.Substring(0, strMsgDeb.Length - 2) & " (équipements "
                    nbrLines = oSelectedRowsClt.Count
                    i = 0
                    While i < nbrLines
                        strMsgDeb &= oGridClt.DataTable.GetValue("Numero de serie", oSelectedRowsClt.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString & ", "
                        i = i + 1
                    End While
                    strMsgDeb = strMsgDeb.Substring(0, strMsgDeb.Length - 2) & " uniquement) ?"
                Else
                    strMsgDeb = strMsgDeb.Substring(0, strMsgDeb.Length - 2) & " ?"
                End If
            End If

            ' MessageBox returns the 1-based index of the button pressed, so 1 means "Oui" and
            ' only then does the transfer run.
            Dim res As Integer = SBOapp.MessageBox(strMsgDeb, 1, "Oui", "Non", "")
            If res = 1 Then
                frmAssistantTransfert_Validation(pFormUID)
            End If
        End If
    End Sub


    Public Sub frmAssistantTransfert_bPrecedent_Click(ByVal pFormUID As String)
        Dim oGridClt As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelFe").Specific

        If SBOforms.Item(pFormUID).PaneLevel > 1 Then
            ' Uses the same skip rule as Next, so from pane 3 with an empty or single-row gSelFe
            ' the wizard returns straight to pane 1.
            If oGridClt.DataTable.GetValue(0, 0).ToString = "" OrElse oGridClt.DataTable.Rows.Count = 1 Then
                SBOforms.Item(pFormUID).PaneLevel = SBOforms.Item(pFormUID).PaneLevel - 2
            Else
                SBOforms.Item(pFormUID).PaneLevel = SBOforms.Item(pFormUID).PaneLevel - 1
            End If
            CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Suivant"

            ' Previous is disabled once pane 1 is reached, so the level cannot go below it.
            If SBOforms.Item(pFormUID).PaneLevel <= 1 Then
                SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
            End If
        Else
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        End If
    End Sub


    Public Sub frmAssistantTransfert_bFiltre_Click(ByVal pFormUID As String, Optional ByVal pOrderBy As String = Nothing)
        frmAssistantTransfert_RefreshList(pFormUID, pOrderBy)
    End Sub

    Public Sub frmAssistantTransfert_bCreer_Click(ByVal pFormUID As String)
        Try
            Dim oRcSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' The site form is opened only when a customer code has been entered, and that code is
            ' passed to frmChantiers_Load.
            If CType(SBOforms.Item(pFormUID).Items.Item("cardCode").Specific, SAPbouiCOM.EditText).Value = "" Then
                SBOapp.MessageBox("Veuillez d'abord renseigner un client", 1, "Ok", "", "")
                Exit Sub
            Else
                Call frmChantiers.frmChantiers_Load(pFormUID, CType(SBOforms.Item(pFormUID).Items.Item("cardCode").Specific, SAPbouiCOM.EditText).Value.ToString)
            End If


        Catch ex As Exception
            ' Errors are shown in the status bar with the handler name and stack trace rather than
            ' raised to the caller.
            SBOTools.StatusBarSetText("LocaOne : frmAssistantTransfert_bCreer_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    Public Sub frmAssistantTransfert_bCreModDoc_Click(ByVal pFormUID As String)
        Dim oFrmContrat As SAPbouiCOM.Form = Nothing

        Try
            ' The form opened by the menu becomes the active form, and the code relies on this
            ' order to get its handle from ActiveForm.
            SBOapp.ActivateMenuItem("2049")
            oFrmContrat = SBOforms.ActiveForm
            ' The form stays frozen while its mode and fields are set, so it redraws once when
            ' unfrozen.
            oFrmContrat.Freeze(True)

            oFrmContrat.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE

            ' Loads the row with key "1" of the LocaOne parameters table, whose U_Souche field
            ' supplies the series to select next.
            SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").GetByKey("1")
            Dim souche As String = SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_Souche").Value.ToString

            CType(oFrmContrat.Items.Item("88").Specific, SAPbouiCOM.ComboBox).Select(souche, SAPbouiCOM.BoSearchKey.psk_ByValue)

            ' Fills item "4" with the customer code kept at module level in
            ' frmAssistantTransfert_CardCode rather than reading this form's field.
            CType(oFrmContrat.Items.Item("4").Specific, SAPbouiCOM.EditText).Value = frmAssistantTransfert_CardCode

            oFrmContrat.Freeze(False)
        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : frmAssistantTransfert_bCreModDoc_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            ' Unfreezing in the Catch block keeps a failure partway through from leaving the
            ' contract form frozen.
            If Not oFrmContrat Is Nothing Then oFrmContrat.Freeze(False)
        End Try
    End Sub


    Public Sub frmAssistantTransfert_cModeleCon_ComboSelect(ByVal pFormUID As String)

        Try

            Dim oCombo As SAPbouiCOM.ComboBox = CType(SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific, SAPbouiCOM.ComboBox)

            Dim strSQL As String
            Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Reads the duration in months of the contract template named by the selected combo
            ' value.
            strSQL = "SELECT Duration FROM OCTT WHERE TmpltName='" & StrClean(oCombo.Selected.Value) & "'"
            oRs.DoQuery(strSQL)

            If Not oRs.EoF Then
                Dim dateFin As Date = CDate(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateMES").Value)
                ' DateAdd by months keeps the day where it can, so a start date of the 31st plus
                ' one month lands on the last day of the shorter month, and a duration of 12 adds
                ' one year.
                dateFin = DateAdd(DateInterval.Month, CInt(oRs.Fields.Item("Duration").Value), dateFin)
                ' DATE FIN is written as a ddMMyyyy string into its user data source; when no
                ' template matches, the previous end date is left unchanged.
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateFIN").Value = Format(dateFin, "ddMMyyyy")
            End If

        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : frmAssistantTransfert_cModeleCon_ComboSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try


    End Sub

    Public Sub frmAssistantTransfert_cTypeDoc_Select(ByVal pFormUID As String, Optional ByVal pConserveSelect As Boolean = False)
        Dim oCombo As SAPbouiCOM.ComboBox
        Dim strSQL As String
        Dim oRs As SAPbobsCOM.Recordset
        Try

            oCombo = CType(SBOforms.Item(pFormUID).Items.Item("cTypeDoc").Specific, SAPbouiCOM.ComboBox)
            Dim objectCode As Integer
            ' "F", "L" and "C" map to invoices, deliveries and orders; any other value leaves
            ' objectCode at 0 for the series query.
            Select Case oCombo.Selected.Value
                Case "F" : objectCode = SAPbobsCOM.BoObjectTypes.oInvoices '13
                Case "L" : objectCode = SAPbobsCOM.BoObjectTypes.oDeliveryNotes '15
                Case "C" : objectCode = SAPbobsCOM.BoObjectTypes.oOrders '17
            End Select

            strSQL = "SELECT Series, SeriesName FROM NNM1 WHERE ObjectCode=" & objectCode.ToString
            oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRs.DoQuery(strSQL)

            oCombo = CType(SBOforms.Item(pFormUID).Items.Item("cSouche").Specific, SAPbouiCOM.ComboBox)

            ' Valid values are removed by index 0 until none remain, so each call rebuilds the
            ' list from scratch.
            While oCombo.ValidValues.Count > 0
                oCombo.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End While


            ' "0" is always added first, so index 0 is the default-series entry that the selection
            ' below picks.
            oCombo.ValidValues.Add("0", "(souche par défaut)")
            While Not oRs.EoF
                oCombo.ValidValues.Add(oRs.Fields.Item("Series").Value.ToString, oRs.Fields.Item("SeriesName").Value.ToString)
                oRs.MoveNext()
            End While

            ' Callers pass pConserveSelect True to skip the reset to the default series after the
            ' list is rebuilt.
            If Not pConserveSelect Then
                oCombo.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End If

        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : frmAssistantTransfert_cTypeDoc_Select : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try


    End Sub

#End Region

#Region "Event Matrice"

#End Region

#Region "Event ComboSelect"

#End Region

#Region "Event ChooseFromList"
    Public Sub frmAssistantTransfert_CFL_Client_event(ByVal pFormUID As String, ByVal pTmpCFLEvent As SAPbouiCOM.ChooseFromListEvent)
        Try
            ' A missing event and an event with no selection both clear the customer code and
            ' name, reload the delivery addresses and disable bCreerCh.
            If pTmpCFLEvent Is Nothing Then
                SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode").ValueEx = ""
                SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardName").ValueEx = ""
                Call frmAssistantTransfert_LoadAdresseLiv(pFormUID)
                SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = False
                Exit Sub
            End If

            If pTmpCFLEvent.SelectedObjects Is Nothing Then
                SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode").ValueEx = ""
                SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardName").ValueEx = ""
                Call frmAssistantTransfert_LoadAdresseLiv(pFormUID)
                SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = False
                Exit Sub
            Else
                Dim oEditCardCode As SAPbouiCOM.EditText = SBOapp.Forms.Item(pFormUID).Items.Item("cardCode").Specific

                ' Column 0 of the first selected row gives the customer code and column 1 its
                ' name.
                SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode").ValueEx = pTmpCFLEvent.SelectedObjects.GetValue(0, CInt(0))
                SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardname").ValueEx = pTmpCFLEvent.SelectedObjects.GetValue(1, CInt(0))
                Call frmAssistantTransfert_LoadAdresseLiv(pFormUID)
                ' bCreerCh is enabled only while a customer is set, matching the check in
                ' bCreer_Click.
                SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = True

                Dim strSQL As String
                Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' The duration lookup and DATE FIN update repeat the contract-model combo handler,
                ' here keyed on the value of the cardCode field.
                strSQL = "SELECT Duration FROM OCTT WHERE TmpltName='" & StrClean(oEditCardCode.Value) & "'"
                oRs.DoQuery(strSQL)

                If Not oRs.EoF Then
                    Dim dateFin As Date = CDate(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateMES").Value)
                    dateFin = DateAdd(DateInterval.Month, CInt(oRs.Fields.Item("Duration").Value), dateFin)
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateFIN").Value = Format(dateFin, "ddMMyyyy")
                End If
            End If

        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : frmAssistantTransfert_CFL_Client_event : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub


#End Region

End Module
