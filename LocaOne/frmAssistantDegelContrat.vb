' Runs a two-pane SAP Business One wizard that unfreezes ("dégel") a rental service contract and
' moves it and its equipment cards to a chosen customer and site. The item event handler routes
' grid clicks, the navigation buttons, the customer choose-from-list and focus changes to the
' handlers below. Picking a grid row loads the contract's customer, agency combo, market and site
' address into the form's user data sources. The Suivant button advances the panes and, on the
' last pane, asks for confirmation and calls frmAssistantDeGelContrat_Validation. Validation does
' all its database changes inside one transaction and records the previous values in a
' clsAnnulDegelLD object before committing. The module field ContractID_AssDegel is set by
' Validation and read by frmAssistantDeGelContrat_UpdateFE, so UpdateFE depends on Validation
' having run first.
Imports LorriNo
Imports ObsaTix

Partial Module frmAssistantDegelContrat

    Public IXVINOR_FAssDegel_Count As Integer
    ''' <summary>
    ''' Number of panes in the wizard. bSuivant raises PaneLevel until it reaches this value and
    ''' then turns into the confirmation step, while bPrecedent never lowers it below 1. With 2,
    ''' pane 1 is the selection and pane 2 is the final screen whose button reads "Terminer".
    ''' </summary>
    Const frmAssistantDegelContrat_NbEcran As Integer = 2

    Public frmAssistantDegelContrat_NumDoc As String
    Public frmAssistantDegelContrat_CardCode As String
    Public frmAssistantDegelContrat_TypeDocSource As String
    ''' <summary>
    ''' Grid query run by LoadSelect, restricted to the listed SrvcType, Status, U_TypeLoc and
    ''' CntrcType values. Later code reads the grid by column position: column 0 is taken as the
    ''' contract ID and column 1 as the customer code. Reordering the select list would therefore
    ''' break the confirmation message, the market lookup, validation and the avenant parameters.
    ''' </summary>
    Private frmAssistantDegelContrat_ReqSql As String = "SELECT ContractID AS 'Contrat', CstmrCode as 'Code Client', CstmrName as 'Nom Client', CntctCode as 'Contact', Descriptio as 'Description', StartDate as 'Du', EndDate as 'Au' FROM OCTR WHERE SrvcType='R' AND Status='F' and OCTR.U_TypeLoc='L' and OCTR.CntrcType='S'"

    ''' <summary>
    ''' Contract being unfrozen. Validation fills it from the selected grid row, and UpdateFE
    ''' appends it unquoted as U_ContractID in each equipment event row. It must therefore hold a
    ''' numeric ID before UpdateFE runs.
    ''' </summary>
    Dim ContractID_AssDegel As String
    ''' <summary>
    ''' Operation number returned by the undo record's Save in Validation. It is passed on to
    ''' UpdateActivity.
    ''' </summary>
    Public frmAssistantDegelContrat_NumOp As String

#Region "Item Event"
    ''' <summary>
    ''' Dispatches the form's item events by event type, then by item UID. pBubbleEvent is never
    ''' changed, so SAP's standard handling of each event goes on after these handlers. Exceptions
    ''' are caught inside the individual handlers, not here.
    ''' </summary>
    Public Sub frmAssistantDegelContrat_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Select Case pEvent.ItemUID
                End Select

            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    ' A press on the grid either filters on a pressed column header or selects a
                    ' row, and it always re-evaluates whether bSuivant may be used.
                    Case "gSelection" : frmAssistantDegelContrat_gSelection_ItemPressed(pFormUID, pEvent)
                    Case "bSuivant" : frmAssistantDegelContrat_bSuivant_Click(pFormUID)
                    Case "bPrecedent" : frmAssistantDegelContrat_bPrecedent_Click(pFormUID)
                End Select

            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Select Case pEvent.ItemUID
                    ' The filter button passes Nothing as the column, whereas a header press on
                    ' the grid passes the pressed column's UID to the same routine.
                    Case "bfiltrer" : frmAssistantDegelContrat_bFiltre_Click(pFormUID, Nothing)
                    Case "bCreerCh" : frmAssistantDegelContrat_bCreer_Click(pFormUID)
                End Select

            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                Select Case pEvent.ItemUID
                    ' Customer chosen through the choose-from-list on tCardCode. The handler fills
                    ' the customer data sources and rebuilds the agency list.
                    Case "tCardCode" : frmAssistantDeGelContrat_CFL_Client_event(pFormUID, pEvent)
                End Select

            Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                Select Case pEvent.ItemUID
                    ' Leaving the site name field with no quotation and no site code makes
                    ' RenseigneAdresse look the site up by the current customer and the typed
                    ' name.
                    Case "tNom" : frmAssistantDegelContrat_RenseigneAdresse(Nothing, pFormUID)
                    ' Leaving the customer field rebuilds the delivery-address combo for whatever
                    ' code is now typed, and clears the customer and site data when the field is
                    ' empty.
                    Case "tCardCode" : frmAssistantDegelContrat_loadAdresseLiv(pFormUID)
                End Select

            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                ' A double-click on the grid acts as Suivant only while bSuivant is enabled, which
                ' gSelection_ItemPressed allows only when a row is selected.
                If pEvent.ItemUID = "gSelection" Then
                    If SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True Then
                        frmAssistantDegelContrat_bSuivant_Click(pFormUID)
                    End If
                End If

            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Stores the form's layout settings for LocaOne when the form is closed.
                SBOTools.FormSaveSettings("LocaOne", pFormUID, True, False)

        End Select

    End Sub
#End Region

#Region "LoadSelect"
    ''' <summary>
    ''' Fills gSelection by running the fixed contract query directly into the grid's DataTable. Any
    ''' failure is shown in the status bar with its stack trace, and the grid keeps its previous
    ''' content.
    ''' </summary>
    Public Sub frmAssistantDegelContrat_LoadSelect(ByVal pFormUID As String)
        Try
            CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(frmAssistantDegelContrat_ReqSql)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
#End Region

#Region "gSelection_ItemPressed"
    ''' <summary>
    ''' Handles a press on gSelection. A header press (Row -1) starts the column filter, and a data
    ''' row press forces a single selection. The selection then decides three things: whether
    ''' contract data is loaded, whether bSuivant is enabled, and whether the info text and market
    ''' combo are filled or cleared. Presses on the row-header column skip the filter and selection
    ''' step but still run the refresh below.
    ''' </summary>
    Public Sub frmAssistantDegelContrat_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Dim TmpGrid As SAPbouiCOM.Grid
        Try
            TmpGrid = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific
            'Selection standard de SAP sur clic en haut d'une colonne
            If pEvent.ColUID <> "RowsHeader" Then
                'Traitement des choix de filtre
                If pEvent.Row = -1 Then
                    ' Row -1 means the column title was pressed, so the pressed column UID is
                    ' handed to the filter routine instead of changing the selection.
                    frmAssistantDegelContrat_bFiltre_Click(pFormUID, pEvent.ColUID)
                Else
                    ' Clearing before adding keeps at most one selected row. Because of this,
                    ' every later read of SelectedRows.Item(0, …) refers to the pressed row.
                    TmpGrid.Rows.SelectedRows.Clear()
                    TmpGrid.Rows.SelectedRows.Add(pEvent.Row)
                End If

            End If

            If TmpGrid.Rows.SelectedRows.Count > 0 Then
                ' The grid row number is passed as is, and LoadDataFromCS reads DataTable row
                ' rowNum with it. Validation, by contrast, maps the selection through
                ' GetDataTableRowIndex.
                frmAssistantDegelContrat_LoadDataFromCS(pFormUID, _
                                                            TmpGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
            Else
                ' With no selection, Suivant is disabled, and this also disables the double-click
                ' shortcut in the item event handler.
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If

            Dim grid As SAPbouiCOM.Grid = SBOApp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            Dim sel As SAPbouiCOM.SelectedRows = grid.Rows.SelectedRows
            Dim info As SAPbouiCOM.EditText = CType(SBOApp.Forms.Item(pFormUID).Items.Item("tInfos").Specific, SAPbouiCOM.EditText)
            If sel.Count <> 0 Then
                ' Shows the text built by GetInfosContrat for the selected contract ID (grid
                ' column 0).
                info.Value = GetInfosContrat(grid.DataTable.GetValue(0, sel.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))
                ' Selects in cMarche the U_MARCHE of one equipment card linked to the contract
                ' through CTR1 (TOP 1). If that value is not among the combo's valid values,
                ' Select throws and the outer catch reports it in the status bar.
                CType(SBOforms.Item(pFormUID).Items.Item("cMarche").Specific, SAPbouiCOM.ComboBox).Select(SBOTools.GetSelect("SELECT TOP 1 U_MARCHE FROM OINS INNER JOIN CTR1 on OINS.InsId=CTR1.InsId where CTR1.ContractId=" & grid.DataTable.GetValue(0, sel.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString()), SAPbouiCOM.BoSearchKey.psk_ByValue)
                SBOApp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = True

            Else
                info.Value = String.Empty
                CType(SBOforms.Item(pFormUID).Items.Item("cMarche").Specific, SAPbouiCOM.ComboBox).Select("", SAPbouiCOM.BoSearchKey.psk_ByValue)
                ' Focus is moved to numserie before tInfos is hidden, because the UI API will not
                ' make the focused item invisible.
                SBOApp.Forms.Item(pFormUID).Items.Item("numserie").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                SBOApp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = False
            End If

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDegelContrat_gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
#End Region

#Region "bSuivant_Click"
    ''' <summary>
    ''' Advances the wizard one pane at a time. Pressed on the last pane, it asks for confirmation
    ''' of the unfreeze and runs Validation only on "Oui". Precedent is enabled on every press
    ''' because any advance leaves a pane to go back to.
    ''' </summary>
    Public Sub frmAssistantDegelContrat_bSuivant_Click(ByVal pFormUID As String)
        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True
        ' Example with NbEcran = 2: on pane 1 the level becomes 2 and the caption changes to
        ' "Terminer". A second press finds 2 < 2 false and goes to the confirmation branch.
        If SBOforms.Item(pFormUID).PaneLevel < frmAssistantDegelContrat_NbEcran Then
            SBOforms.Item(pFormUID).PaneLevel += 1
            If SBOforms.Item(pFormUID).PaneLevel = frmAssistantDegelContrat_NbEcran Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If
        Else
            Dim intMsgboxResult As Integer
            Dim msg As String = "Confirmez-vous le dégel du contrat "
            Dim MonGrid As SAPbouiCOM.Grid = SBOApp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            Dim selectedRows As SAPbouiCOM.SelectedRows = MonGrid.Rows.SelectedRows
            ' Builds the question from grid column 0 of the first selected row. This relies on a
            ' selection existing, which the enabled state of bSuivant ensures.
            msg = msg & "n°" & MonGrid.DataTable.GetValue(0, selectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString()
            msg = msg & " ?"
            ' MessageBox returns the 1-based number of the pressed button, so 1 means the first
            ' button, "Oui". Any other answer leaves the form on the last pane with nothing
            ' changed.
            intMsgboxResult = SBOApp.MessageBox(msg, 1, "Oui", "Non")
            If intMsgboxResult = 1 Then
                frmAssistantDeGelContrat_Validation(pFormUID)
            End If
        End If
    End Sub
#End Region

#Region "bCreer_Click"
    ''' <summary>
    ''' Opens the site creation form (frmChantiers_Load) for the customer typed in tCardCode. It
    ''' refuses with a message when the field is empty, even though bCreerCh is already disabled
    ''' whenever the choose-from-list clears the customer.
    ''' </summary>
    Public Sub frmAssistantDegelContrat_bCreer_Click(ByVal pFormUID As String)
        Dim TmpRecordset As SAPbobsCOM.Recordset
        Try
            TmpRecordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            If CType(SBOforms.Item(pFormUID).Items.Item("tCardCode").Specific, SAPbouiCOM.EditText).Value = "" Then
                SBOApp.MessageBox("Veuillez d'abord renseigner un client", 1, "Ok", "", "")
                Exit Sub
            End If

            Call frmChantiers_Load(pFormUID, CType(SBOforms.Item(pFormUID).Items.Item("tCardCode").Specific, SAPbouiCOM.EditText).Value.ToString)
        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : frmAssistantDegelContrat_bCreer_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub
#End Region

#Region "bPrecedent_Click"
    ''' <summary>
    ''' Moves back one pane and always restores the "Suivant" caption, since leaving the last pane
    ''' means the next press advances again. Precedent is disabled once pane 1 is reached. If the
    ''' form is already on pane 1, the button is simply disabled.
    ''' </summary>
    Public Sub frmAssistantDegelContrat_bPrecedent_Click(ByVal pFormUID As String)

        If SBOforms.Item(pFormUID).PaneLevel > 1 Then
            SBOforms.Item(pFormUID).PaneLevel -= 1
            CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Suivant"
            If SBOforms.Item(pFormUID).PaneLevel <= 1 Then
                SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
            End If
        Else
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        End If

    End Sub
#End Region

#Region "Choose From List Event"
    ''' <summary>
    ''' Applies a choose-from-list result for the customer. When there is no event or no chosen
    ''' object, it clears code and name, rebuilds the now-empty agency list and disables site
    ''' creation. Otherwise it copies the first and second fields of the first chosen row, rebuilds
    ''' the agencies, shows the customer's specific contract conditions and enables site creation.
    ''' </summary>
    Public Sub frmAssistantDeGelContrat_CFL_Client_event(ByVal pFormUID As String, ByVal pTmpCFLEvent As SAPbouiCOM.ChooseFromListEvent)
        Try
            If pTmpCFLEvent Is Nothing Then
                SBOApp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode").ValueEx = ""
                SBOApp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardName").ValueEx = ""
                Call frmAssistantDegelContrat_loadAdresseLiv(pFormUID)
                SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = False

            ElseIf pTmpCFLEvent.SelectedObjects Is Nothing Then
                SBOApp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode").ValueEx = ""
                SBOApp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardName").ValueEx = ""
                Call frmAssistantDegelContrat_loadAdresseLiv(pFormUID)
                SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = False

            Else
                ' Reads the first chosen record only (row 0). Its column 0 is stored as the
                ' customer code and column 1 as the name.
                SBOApp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("CardCode").ValueEx = pTmpCFLEvent.SelectedObjects.GetValue(0, 0)
                SBOApp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("CardName").ValueEx = pTmpCFLEvent.SelectedObjects.GetValue(1, 0)
                Call frmAssistantDegelContrat_loadAdresseLiv(pFormUID)
                LocaOne.ShowContratsConditionsSpecifics(pTmpCFLEvent.SelectedObjects.GetValue(0, 0))
                SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = True
            End If
        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : frmAssistantDegelContrat_CFL_Client_event : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub
#End Region

#Region "LoadAdresseLiv"
    ''' <summary>
    ''' Rebuilds the cAgence combo from the delivery addresses (AdresType 'S' in CRD1) of the
    ''' customer typed in tCardCode, and adds a blank entry at the end. It keeps the previous choice
    ''' when the new customer has an address with the same name. For an empty code it clears the
    ''' customer and site fields and disables cAgence and tNom.
    ''' </summary>
    Sub frmAssistantDegelContrat_loadAdresseLiv(ByVal pFormUID As String)
        Dim cardCode, soldAdr As String
        Dim adrCombo As SAPbouiCOM.ComboBox
        cardCode = CType(SBOforms.Item(pFormUID).Items.Item("tCardCode").Specific, SAPbouiCOM.EditText).Value.ToString.Trim
        adrCombo = CType(SBOforms.Item(pFormUID).Items.Item("cAgence").Specific, SAPbouiCOM.ComboBox)
        Try
            ' Selected throws when nothing is chosen in the combo, so the catch records an empty
            ' previous value instead.
            soldAdr = adrCombo.Selected.Value
        Catch
            soldAdr = ""
        End Try

        'remove existing values
        Dim i As Integer
        ' Valid values are removed by index from the last to the first so the indexes still to be
        ' removed stay valid. For example, with 3 values the loop removes index 2, then 1, then 0.
        For i = adrCombo.ValidValues.Count To 1 Step -1
            adrCombo.ValidValues.Remove(i - 1, SAPbouiCOM.BoSearchKey.psk_Index)
        Next i

        ' No customer: clears the customer data sources and blanks the site fields through
        ' RenseigneAdresse's name-lookup branch, since no site matches an empty customer with the
        ' current name. It then locks the agency and site name fields.
        If cardCode Is Nothing Or cardCode = "" Then
            SBOApp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode").ValueEx = ""
            SBOApp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardName").ValueEx = ""
            Call frmAssistantDegelContrat_RenseigneAdresse(Nothing, pFormUID)
            SBOforms.Item(pFormUID).Items.Item("cAgence").Enabled = False
            SBOforms.Item(pFormUID).Items.Item("tNom").Enabled = False
        Else
            Try
                Dim oRs As SAPbobsCOM.Recordset
                oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' Single quotes in the code are doubled so the value stays inside the SQL literal.
                ' Only delivery-type addresses are listed.
                oRs.DoQuery("Select Address from CRD1 where cardcode='" & cardCode.Replace("'", "''") & "' AND AdresType='S'")
                While Not oRs.EoF
                    adrCombo.ValidValues.Add(oRs.Fields.Item("Address").Value.ToString, Nothing)
                    oRs.MoveNext()
                End While
                'Ajout d'une ligne vide
                adrCombo.ValidValues.Add("", "")
                ' The fields are enabled only after the list is rebuilt, so the user never picks
                ' from the previous customer's addresses.
                SBOforms.Item(pFormUID).Items.Item("cAgence").Enabled = True
                SBOforms.Item(pFormUID).Items.Item("tNom").Enabled = True

                'reselection de la valeur
                Try
                    ' Restores the earlier agency by value. When the new customer has no address
                    ' with that name, Select throws and the blank entry added above is chosen
                    ' instead.
                    adrCombo.Select(soldAdr, SAPbouiCOM.BoSearchKey.psk_ByValue)
                Catch
                    adrCombo.Select("", SAPbouiCOM.BoSearchKey.psk_ByValue)
                End Try

            Catch ex As Exception
                SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDegelContrat_loadAdresseLiv : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            End Try
        End If

    End Sub
#End Region

#Region "Old Validation"
    ''' <summary>
    ''' Unfreezes the selected contract with no transaction around the steps. It applies the
    ''' optional DateFIN end date, sets the status to approved, reassigns every linked equipment
    ''' card to the contract's current customer and writes one equipment event per card plus one
    ''' contract event. It then offers the avenant document and closes the form. A failed contract
    ''' update stops the routine, while a failed card update is only reported and the loop goes on.
    ''' </summary>
    Sub frmAssistantOldDegelContrat_Validation(ByVal pFormUID As String)
        Dim CardCode As String
        Dim ContractID As String
        Dim BDDContrat As SAPbobsCOM.ServiceContracts
        Dim ConnectedeqCard As SAPbobsCOM.CustomerEquipmentCards
        Dim errCode As Integer
        Dim errMsg As String = ""
        Dim reqStr As String = ""
        Dim ret As Integer
        Dim cForm As SAPbouiCOM.Form
        Dim cItems As SAPbouiCOM.Items
        Dim cGrid As SAPbouiCOM.Grid

        Try
            Dim oRs As SAPbobsCOM.Recordset
            Dim oRs2 As SAPbobsCOM.Recordset
            oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRs2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ConnectedeqCard = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            BDDContrat = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

            'recupératio du client de lafiche equipement sélectionnée
            cForm = SBOforms.Item(pFormUID)
            cItems = cForm.Items
            cGrid = CType(cItems.Item("gSelection").Specific, SAPbouiCOM.Grid)
            ' GetDataTableRowIndex converts the selected grid row into its DataTable row, so the
            ' ID still matches when the grid shows rows in a different order from its DataTable.
            ContractID = CType(cGrid.DataTable.GetValue(0, cGrid.GetDataTableRowIndex(cGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))), String)

            'Init infos CS avant dégel
            If BDDContrat.GetByKey(ContractID) = False Then
                SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDegelContrat_Validation : Impossible d'accéder au contrat de service numéro " & ContractID.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Exit Sub
            End If

            CardCode = BDDContrat.CustomerCode
            'Dégel du contrat

            If SBOTools.GetValEditText(pFormUID, "DateFIN").ToString.Trim <> "" Then
                ' DateFIN is optional. When it is blank, the contract keeps its current end date.
                BDDContrat.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "DateFIN"))
            End If
            BDDContrat.Status = SAPbobsCOM.BoSvcContractStatus.scs_Approved
            ret = BDDContrat.Update

            If ret <> 0 Then
                SBOcomp.GetLastError(errCode, errMsg)
                SBOTools.SetStatusBarMessage("LocaOne : Impossible de dégeler le contrat de service de location ! Err#" & errCode.ToString & ":" & errMsg, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Exit Sub
                'mise à jour de la fiche équipement avec affectation du nouveau client 
            Else
                ' CTR1 holds one row per contract line, so each linked equipment card is handled
                ' once per line that references it.
                oRs.DoQuery("SELECT insID FROM CTR1 WHERE ContractID=" & ContractID)
                While Not (oRs.EoF)
                    ConnectedeqCard.GetByKey(oRs.Fields.Item("insID").Value)
                    ConnectedeqCard.CustomerCode = CardCode
                    ret = ConnectedeqCard.Update

                    If ret <> 0 Then
                        SBOcomp.GetLastError(errCode, errMsg)
                        SBOTools.SetStatusBarMessage("LocaOne : Impossible de réaffecter un equipement au client ! Err#" & errCode.ToString & ":" & errMsg, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    End If
                    'creation de l'evenement fiche equipement:
                    'Génération du contenu de la table des événements
                    reqStr = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & oRs.Fields.Item("insID").Value.ToString & ", "
                    reqStr += "'" & Objets.StrClean(ConnectedeqCard.CustomerCode) & "', "
                    reqStr += "'" & Format(Date.Now, "yyyyMMdd") & "',"
                    reqStr += "'" & Format(Date.Now, "HHmm") & "',"
                    reqStr += "4,"
                    ' U_Date1 is the operation date typed on the form, formatted as yyyyMMdd like
                    ' the creation date U_Date.
                    reqStr += "'" & Format(CType(cForm.DataSources.UserDataSources.Item("Date").Value, Date), "yyyyMMdd") & "',"
                    reqStr += "'" & Objets.StrClean(cForm.DataSources.UserDataSources.Item("Commentair").Value.ToString) & "',"
                    reqStr += "'',"
                    reqStr += "'',"
                    reqStr += "'',"
                    reqStr += "'" & Objets.StrClean(SBOcomp.UserName) & "',"
                    reqStr += "'" & Objets.StrClean(My.Computer.Name) & "'"
                    reqStr += " FROM [@IXVINOR_LOCAONE_EVTFE]"

                    oRs2.DoQuery(reqStr)
                    oRs.MoveNext()
                End While

                'Génération du contenu de la table des événements CS

                reqStr = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & (ContractID) & ", "
                reqStr += "'" & Objets.StrClean(BDDContrat.CustomerCode) & "', "
                reqStr += "'" & Format(Date.Now, "yyyyMMdd") & "',"
                reqStr += "'" & Format(Date.Now, "HHmm") & "',"
                reqStr += "4,"
                reqStr += "'" & Format(CType(cForm.DataSources.UserDataSources.Item("Date").Value, Date), "yyyyMMdd") & "',"
                reqStr += "'" & Objets.StrClean(cForm.DataSources.UserDataSources.Item("Commentair").Value.ToString) & "',"
                reqStr += "'',"
                reqStr += "'',"
                reqStr += "'',"
                reqStr += "'" & Objets.StrClean(SBOcomp.UserName) & "',"
                reqStr += "'" & Objets.StrClean(My.Computer.Name) & "'"
                reqStr += " FROM [@IXVINOR_LOCAONE_EVTCS]"

                oRs2.DoQuery(reqStr)
            End If


            Dim oGrid As SAPbouiCOM.Grid = SBOApp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            Dim sel As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows

            'Proposer la génération de l'avenant de dégel.            
            If SBOApp.MessageBox("Voulez-vous générer le document ""Avenant de Dégel de Contrat""?", 1, "Oui", "Non", "") = 1 Then
                ' The avenant is addressed to the customer in grid column 1, that is the customer
                ' the contract had when the grid was loaded.
                frmSelectionModeleContrat.CardCode = oGrid.DataTable.GetValue(1, oGrid.GetDataTableRowIndex(sel.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))
                frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                frmSelectionModeleContrat.PrefixDoc = "Av_Degel"
                frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                frmSelectionModeleContrat.ContractID = oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(sel.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))
                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
            End If

            ' The wizard is closed before the final confirmation is shown.
            cForm.Close()
            SBOTools.SetStatusBarMessage("LocaOne : Degel du contrat effectué.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            SBOApp.MessageBox("Degel du contrat effectué.", 1, "Ok", "", "")
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDegelContrat_Validation : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

#End Region

#Region "LoadDataFromCS"
    ''' <summary>
    ''' Fills the form from the contract in DataTable row rowNum. It copies the contract's customer
    ''' code and name into the data sources, rebuilds the agency list and preselects the agency
    ''' stored on the equipment card whose serial number matches the current contract line. It also
    ''' fills the site address from the contract's model quotation. A contract that cannot be read
    ''' leaves the form unchanged.
    ''' </summary>
    Sub frmAssistantDegelContrat_LoadDataFromCS(ByVal pFormUID As String, ByVal rowNum As Integer)
        Dim monGrid As SAPbouiCOM.Grid
        Dim numService As String
        Dim BddContrat As SAPbobsCOM.ServiceContracts
        Dim BddEqCard As SAPbobsCOM.CustomerEquipmentCards
        Dim insId As String
        Dim reqStr As String
        Dim CBAgence As SAPbouiCOM.ComboBox
        Dim Agence As String
        Dim Recordset As SAPbobsCOM.Recordset

        monGrid = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific
        'Chargement des données du CS
        numService = monGrid.DataTable.GetValue(0, rowNum)
        Try
            BddEqCard = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            BddContrat = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            CBAgence = CType(SBOforms.Item(pFormUID).Items.Item("cAgence").Specific, SAPbouiCOM.ComboBox)
            If BddContrat.GetByKey(numService) Then

                'get Client
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CardCode").ValueEx = BddContrat.CustomerCode
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CardName").ValueEx = BddContrat.CustomerName
                'get Agence
                Call frmAssistantDegelContrat_loadAdresseLiv(pFormUID)
                insId = BddContrat.Lines.InternalSerialNum
                ' The contract line only holds the internal serial number, so the equipment card
                ' key (InsID) is found in OINS by that number.
                Recordset.DoQuery("select InsID FROM OINS where internalSN='" & insId.Replace("'", "''") & "'")

                If Not Recordset.EoF Then
                    If BddEqCard.GetByKey(Recordset.Fields.Item("InsID").Value.ToString) Then
                        Agence = CType(BddEqCard.UserFields.Fields.Item("U_IXVINOR_Agence").Value.ToString, String).Trim()

                        If Agence <> "" Then
                            Try
                                ' A failure to select the stored agency is ignored, so an agency
                                ' missing from the customer's addresses leaves the combo as
                                ' rebuilt.
                                CBAgence.Select(Agence)
                            Catch
                            End Try
                        End If
                    End If

                End If

                'Ajout de la recherche du devis modèle et de son adresse
                reqStr = "select [U_NumDevis] as devis  from [@IXVINOR_CONTRATSERVICE] where code=" & numService
                ' The contract's model quotation number is kept in @IXVINOR_CONTRATSERVICE under
                ' the contract ID. When a row exists, the site address is taken from that
                ' quotation.
                Recordset.DoQuery(reqStr)
                If Not Recordset.EoF Then
                    Call frmAssistantDegelContrat_RenseigneAdresse(Recordset.Fields.Item("devis").Value.ToString, pFormUID)
                End If
            End If

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDegelContrat_LoadDataFromCS : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
#End Region

#Region "Renseigne Adresse"
    ''' <summary>
    ''' Fills the site fields (Nom, Adresse1-3, CP, Ville) in one of three ways. With NumDevis, it
    ''' uses the site named on that quotation for the quotation's customer. With codeChantier, it
    ''' looks the site up by its code. With neither, it uses the customer in tCardCode and the name
    ''' typed in tNom. Only the quotation path with an empty site name and the name-lookup path with
    ''' no match blank the fields.
    ''' </summary>
    Sub frmAssistantDegelContrat_RenseigneAdresse(ByVal NumDevis As String, ByVal pformUID As String, Optional ByVal codeChantier As String = Nothing)
        Dim NomAdresse As String = ""
        Dim CodeClient As String = ""
        Dim reqStr As String
        Dim Re1 As SAPbobsCOM.Recordset = Nothing
        Try
            Re1 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            If Not (NumDevis Is Nothing) Then
                ' A quotation that is not found leaves NomAdresse empty, and the branch below then
                ' blanks every site field.
                reqStr = "select cardCode, U_IXVINOR_Chantier from OQUT where Docnum='" & NumDevis & "'"
                Re1.DoQuery(reqStr)
                If Not Re1.EoF Then
                    NomAdresse = CType(Re1.Fields.Item("U_IXVINOR_Chantier").Value, String)
                    CodeClient = CType(Re1.Fields.Item("CardCode").Value, String)
                End If
                If NomAdresse.Trim() <> "" Then
                    ' The site is matched on both customer and name, because the quotation only
                    ' stores the site's name. When there is no match, the fields keep their
                    ' current values.
                    Re1.DoQuery( _
                            "select * from [@IXVINOR_Chantiers] where U_codecli='" _
                            & Objets.StrClean(CodeClient) & "' and U_Nom = '" & Objets.StrClean(NomAdresse) & "'")


                    If Not Re1.EoF Then
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = CType(Re1.Fields.Item("U_Nom").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = CType(Re1.Fields.Item("U_Adr1").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = CType(Re1.Fields.Item("U_Adr2").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = CType(Re1.Fields.Item("U_Adr3").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = CType(Re1.Fields.Item("U_CP").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = CType(Re1.Fields.Item("U_Ville").Value, String)
                    End If
                Else
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = ""
                End If
            Else
                If Not (codeChantier Is Nothing) Then
                    ' Lookup by the site's code. An unknown code is reported in the status bar and
                    ' the fields keep their current values.
                    Re1.DoQuery("select * from [@IXVINOR_Chantiers] where [code]='" & codeChantier & "'")
                    If Not Re1.EoF Then
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = CType(Re1.Fields.Item("U_Nom").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = CType(Re1.Fields.Item("U_Adr1").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = CType(Re1.Fields.Item("U_Adr2").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = CType(Re1.Fields.Item("U_Adr3").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = CType(Re1.Fields.Item("U_CP").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = CType(Re1.Fields.Item("U_Ville").Value, String)
                    Else
                        SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDegelContrat_RenseigneAdresse : Nom de chantier non valide", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                    End If
                Else
                    ' Fallback used on leaving tNom and when the customer is cleared: it matches
                    ' the typed site name for the typed customer, and blanks all site fields when
                    ' nothing matches.
                    Re1.DoQuery("Select * from [@IXVINOR_Chantiers] where U_codecli='" & Objets.StrClean(CType(SBOforms.Item(pformUID).Items.Item("tCardCode").Specific, SAPbouiCOM.EditText).Value.ToString) & "' and U_Nom = '" & Objets.StrClean(CType(SBOforms.Item(pformUID).Items.Item("tNom").Specific, SAPbouiCOM.EditText).Value.ToString.Trim()) & "'")
                    If Not Re1.EoF Then
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = CType(Re1.Fields.Item("U_Nom").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = CType(Re1.Fields.Item("U_Adr1").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = CType(Re1.Fields.Item("U_Adr2").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = CType(Re1.Fields.Item("U_Adr3").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = CType(Re1.Fields.Item("U_CP").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = CType(Re1.Fields.Item("U_Ville").Value, String)
                    Else
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = ""
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = ""
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = ""
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = ""
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = ""
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = ""
                    End If
                End If

            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDegelContrat_RenseigneAdresse : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        Finally
            ' The recordset is released in Finally, so the COM object is freed whether the lookup
            ' succeeded, found nothing or threw.
            If Re1 IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(Re1)
        End Try


    End Sub
#End Region

#Region "Update FE "
    ''' <summary>
    ''' Reassigns equipment card pInsID to pNouveauClient. When a site name is on the form it also
    ''' copies the site address, and it always copies the agency and market and clears AgenceInt.
    ''' The previous values are stored in pInfosFEs under the card ID so the undo record can restore
    ''' them. On success it writes an equipment event tied to ContractID_AssDegel. On failure it
    ''' rolls back the caller's transaction, and the caller detects this through
    ''' SBOTools.InTransaction.
    ''' </summary>
    Sub frmAssistantDeGelContrat_UpdateFE(ByVal pInsID As String, ByVal pNouveauClient As String, ByVal pFormUID As String, ByRef pInfosFEs As Hashtable)
        Dim ConnectedeqCard As SAPbobsCOM.CustomerEquipmentCards
        ConnectedeqCard = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
        Dim errCode As Integer
        Dim errMsg As String = ""
        Dim ret As Integer
        Dim reqStr As String = ""
        Dim cForm As SAPbouiCOM.Form
        Dim oRs2 As SAPbobsCOM.Recordset
        Dim infosImportantes As InfosFE


        oRs2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        cForm = SBOApp.Forms.Item(pFormUID)
        ' The result of GetByKey is not tested, so the fields below are set on whatever the object
        ' holds and a failure shows up only as a failed Update.
        ConnectedeqCard.GetByKey(pInsID)
        ConnectedeqCard.CustomerCode = pNouveauClient

        infosImportantes = New InfosFE
        ' The address is changed only when a site name is given. The old location is pushed to the
        ' front of the history field, separated by a carriage return. For example, history "A"
        ' with location "B" becomes "B" + CR + "A", and the original history is kept for undo.
        If SBOTools.GetValEditText(pFormUID, "tNom").ToString.Trim <> "" Then
            infosImportantes.HistoChantiers = CType(ConnectedeqCard.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value, String)
            ConnectedeqCard.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value = ConnectedeqCard.InstallLocation + ControlChars.Cr + ConnectedeqCard.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value
            infosImportantes.InstallLocation = ConnectedeqCard.InstallLocation
            ConnectedeqCard.InstallLocation = SBOTools.GetValEditText(pFormUID, "tNom")
            infosImportantes.Street = ConnectedeqCard.Street
            ConnectedeqCard.Street = SBOTools.GetValEditText(pFormUID, "tAdr1")
            infosImportantes.Block = ConnectedeqCard.Block
            ConnectedeqCard.Block = SBOTools.GetValEditText(pFormUID, "tAdr2")
            infosImportantes.County = ConnectedeqCard.County
            ConnectedeqCard.County = SBOTools.GetValEditText(pFormUID, "tAdr3")
            infosImportantes.City = ConnectedeqCard.City
            ConnectedeqCard.City = SBOTools.GetValEditText(pFormUID, "tVille")
            infosImportantes.ZipCode = ConnectedeqCard.ZipCode
            ConnectedeqCard.ZipCode = SBOTools.GetValEditText(pFormUID, "tCP")
        End If

        ' Agency, internal agency and market are overwritten on every card whether or not a site
        ' is given. The agency and market come from the form's combos, and the internal agency is
        ' emptied.
        infosImportantes.Agence = ConnectedeqCard.UserFields.Fields.Item("U_IXVINOR_Agence").Value
        ConnectedeqCard.UserFields.Fields.Item("U_IXVINOR_Agence").Value = SBOTools.GetValComboBox(pFormUID, "cAgence")
        infosImportantes.AgenceInt = ConnectedeqCard.UserFields.Fields.Item("U_IXVINOR_AgenceInt").Value
        ConnectedeqCard.UserFields.Fields.Item("U_IXVINOR_AgenceInt").Value = ""
        infosImportantes.Marche = ConnectedeqCard.UserFields.Fields.Item("U_MARCHE").Value
        ConnectedeqCard.UserFields.Fields.Item("U_MARCHE").Value = SBOTools.GetValComboBox(pFormUID, "cMarche")


        ' Only the first snapshot per card is kept. If the same card were updated twice, the
        ' stored values would still be the ones from before the unfreeze.
        If Not pInfosFEs.ContainsKey(pInsID) Then
            pInfosFEs.Add(pInsID, infosImportantes)
        End If


        ret = ConnectedeqCard.Update

        If ret <> 0 Then
            SBOcomp.GetLastError(errCode, errMsg)
            SBOTools.SetStatusBarMessage("LocaOne : Impossible de réaffecter un equipement au client ! Err#" & errCode.ToString & ":" & errMsg, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            ' On failure the whole transaction is rolled back here, so the caller must test
            ' SBOTools.InTransaction after each call and stop when it is False.
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            SBOTools.AddLog("frmAssistantDeGelContrat_Validation : RollBack effectué", 3)
        Else
            SBOTools.AddLog("DegelContrat_Validation : Mise à jour de la FE " & pInsID.ToString & " effectuée", 5)
            SBOTools.AddLog("DegelContrat_Validation : Création d'un enregistrement dans IXVINOR_LOCAONE_EVTFE", 4)
            'creation de l'evenement fiche equipement:
            'Génération du contenu de la table des événements
            reqStr = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure, " & _
                      "U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & pInsID.ToString & ", "
            reqStr += "'" & Objets.StrClean(ConnectedeqCard.CustomerCode) & "', "
            reqStr += "'" & Format(Date.Now, "yyyyMMdd") & "',"
            reqStr += "'" & Format(Date.Now, "HHmm") & "',"
            reqStr += "4,"
            reqStr += "'" & Format(CType(cForm.DataSources.UserDataSources.Item("Date").Value, Date), "yyyyMMdd") & "',"
            reqStr += "'" & Objets.StrClean(cForm.DataSources.UserDataSources.Item("Commentair").Value.ToString) & "',"
            reqStr += "'',"
            reqStr += "'',"
            reqStr += "'',"
            reqStr += "'" & Objets.StrClean(SBOcomp.UserName) & "',"
            reqStr += "'" & Objets.StrClean(My.Computer.Name) & "',"
            reqStr += ContractID_AssDegel.ToString
            reqStr += " FROM [@IXVINOR_LOCAONE_EVTFE]"
            SBOTools.AddLog("DegelContrat_Validation : " & reqStr, 6)
            oRs2.DoQuery(reqStr)
        End If

    End Sub
#End Region

#Region "Validation"
    ''' <summary>
    ''' Validates and applies the unfreeze. It checks the required fields, the market choice and
    ''' that no service call exists, then starts a transaction. Inside it, it updates the end dates,
    ''' unlinks the linked cards, sets the contract approved for the new customer, reassigns the
    ''' cards and related contracts, relinks the cards, rewrites the model quotation and logs the
    ''' events. It saves the undo record and commits. After the commit it corrects service contract
    ''' keys, opens the quotations whose market changed and offers the avenant. Every failure before
    ''' the commit rolls back and exits.
    ''' </summary>
    Sub frmAssistantDeGelContrat_Validation(ByVal pFormUID As String)

        Dim devis As String
        Dim clientsLies As New Microsoft.VisualBasic.Collection()
        Dim FesLiees As New Microsoft.VisualBasic.Collection()
        Dim FesContratsLies As New Microsoft.VisualBasic.Collection()
        Dim csLies As New Microsoft.VisualBasic.Collection()
        Dim annulationDeGel As New clsAnnulDegelLD
        Dim BDDContrat As SAPbobsCOM.ServiceContracts
        Dim BDDEquipement As SAPbobsCOM.CustomerEquipmentCards
        Dim errCode As Integer
        Dim cardCode As String
        Dim reqstr As String = ""
        Dim infosCS As New Hashtable()
        Dim infosFE As New Hashtable()
        Dim infosDevis As New Hashtable
        Dim ret As Integer
        Dim NewNumQuotation As String
        Dim errMsg As String = ""
        Dim cForm As SAPbouiCOM.Form
        Dim cItems As SAPbouiCOM.Items
        Dim cGrid As SAPbouiCOM.Grid
        Dim ValeurMarche As String = ""
        Dim ListDevisOuverts As New Microsoft.VisualBasic.Collection()


        Try

            SBOTools.AddLog("DegelContrat_Validation : Début", 3)

            ' Both the site name and the customer code data sources must be filled. The site name
            ' is what decides later whether the cards' addresses are changed.
            If CType(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Nom").ValueEx, String) = "" Or CType(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode").ValueEx, String) = "" Then
                SBOTools.AddLog("DegelContrat_Validation : Le chantier et/ou le client n'est pas renseigné. Validation Impossible", 4)
                SBOApp.MessageBox("Le chantier et/ou le client n'est pas renseigné. Validation Impossible", 1, "Ok", "", "")
                Exit Sub
            End If

            ' The operation date is required because every event row formats it into U_Date1.
            If SBOTools.GetValEditText(pFormUID, "Date") = "" Then
                SBOTools.AddLog("DegelContrat_Validation : Date de l'opération vide", 4)
                SBOApp.MessageBox("Veuillez renseigner la date de l'opération", 1, "Ok", "", "")
                Exit Sub
            End If

            'Déclaration des objets utiles
            Dim oRs As SAPbobsCOM.Recordset
            Dim oRs2 As SAPbobsCOM.Recordset
            oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRs2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            BDDEquipement = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            BDDContrat = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

            cForm = SBOforms.Item(pFormUID)
            cItems = cForm.Items
            cGrid = CType(cItems.Item("gSelection").Specific, SAPbouiCOM.Grid)
            'Recupération du client et des FEs
            cardCode = CType(cItems.Item("tCardCode").Specific, SAPbouiCOM.EditText).Value

            ' The typed tCardCode value is the customer that the contract, the related contracts,
            ' the cards and the model quotation are all reassigned to.
            If cardCode.Trim = "" Then
                SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDeGelContrat_Validation : Dégel du contrat impossible : Il faut au minimum indiquer un code client.", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Exit Sub
            End If

            ' The contract ID is read from the selected grid row, mapped to its DataTable row, and
            ' stored at module level for UpdateFE.
            ContractID_AssDegel = CType(cGrid.DataTable.GetValue(0, cGrid.GetDataTableRowIndex(cGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))), String)

            Dim changeMarche As Boolean = False
            Dim ValeurMarcheInitial As String
            ValeurMarche = SBOTools.GetValComboBox(pFormUID, "cMarche")
            oRs.DoQuery("Select U_NumDevis from [@IXVINOR_ContratService] where code='" & ContractID_AssDegel.ToString & "'")
            If Not oRs.EoF Then
                ' The reference market is the one on the contract's model quotation. The
                ' comparison happens only when the contract has a row in @IXVINOR_ContratService.
                ValeurMarcheInitial = SBOTools.GetSelect("Select U_Marche from OQUT where DocNum = '" & Objets.StrClean(oRs.Fields.Item(0).Value.ToString) & "'")
                If ValeurMarcheInitial <> ValeurMarche Then
                    ' A different market needs an explicit confirmation (button 1). Confirming
                    ' sets changeMarche, which later opens the rewritten quotation for a price
                    ' check. An unchanged, non-empty market is also confirmed, and cancelling
                    ' either prompt exits before any change is made.
                    If SBOApp.MessageBox("ATTENTION. Vous avez modifié le marché du contrat." & vbCrLf & "Vous devrez vérifier les conditions tarifaires liées sur le devis modèle.", 2, "Confirmer", "Annuler", "") <> 1 Then
                        Exit Sub
                    Else
                        changeMarche = True
                    End If
                Else
                    If ValeurMarcheInitial <> "" Then
                        If SBOApp.MessageBox("ATTENTION. Le marché du contrat n'a pas été modifié." & vbCrLf & "Merci de confirmer que le marché est correct.", 2, "Confirmer", "Annuler", "") <> 1 Then
                            Exit Sub
                        End If
                    End If
                End If
            End If


            'récupération des FEs liées au contrat à dégeler
            annulationDeGel.ContractID = ContractID_AssDegel

            ' A service call on the contract blocks the unfreeze. The check comes before the
            ' transaction starts, so leaving here needs no rollback.
            If checkServicesCallsOnCS(ContractID_AssDegel.ToString) Then
                SBOApp.MessageBox("Validation impossible, un appel de service existe sur ce contrat", 1, "Ok", "", "")
                Exit Sub
            End If

            'Début de la transaction
            SBOTools.StartTransaction()
            'Récupération des FE liées au CS

            oRs.DoQuery("SELECT insID FROM CTR1 WHERE ContractID=" & ContractID_AssDegel)
            ' Cards are added with their own ID as key so that FesLiees.Contains can test them
            ' later. The same card appearing twice for this contract would make Add throw, and the
            ' catch then rolls back.
            While Not (oRs.EoF)
                FesLiees.Add(oRs.Fields.Item("insID").Value, oRs.Fields.Item("insID").Value)
                oRs.MoveNext()
            End While

            ' Registers the contract itself in the undo record.
            annulationDeGel.AddElements(ContractID_AssDegel, clsAnnulation.enTypeElement.ContratDeService)

            'Suppression: Stockage des déléments modifiés
            oRs.DoQuery("select ContractID, InsID from CTR1 where INSID in(select Insid from CTR1 where ContractID=" & ContractID_AssDegel & ")")
            ' Registers for undo every contract and card that shares a card with this contract,
            ' this contract included, one pair per CTR1 line.
            While Not (oRs.EoF)
                annulationDeGel.AddElements(oRs.Fields.Item(0).Value.ToString, clsAnnulation.enTypeElement.ContratDeService)
                annulationDeGel.AddElements(oRs.Fields.Item(1).Value.ToString, clsAnnulation.enTypeElement.FicheEquipement)
                oRs.MoveNext()
            End While

            'Récupération des contrats des autres FEs actives du contrat
            oRs.DoQuery("SELECT ContractID FROM CTR1 WHERE insID IN (SELECT insID FROM CTR1 WHERE ContractID=" & ContractID_AssDegel & ") AND ContractID<>" & ContractID_AssDegel)
            ' Other contracts that reference any card of this contract. Their customer is changed
            ' later in the same transaction.
            While Not (oRs.EoF)
                csLies.Add(oRs.Fields.Item("ContractID").Value)
                oRs.MoveNext()
            End While


            'Récupération des Fes des autres contrats de ces FEs actives du contrat
            oRs.DoQuery("SELECT DISTINCT InsID FROM CTR1 WHERE ContractID IN (SELECT ContractID FROM CTR1 WHERE insID IN (SELECT insID FROM CTR1 WHERE ContractID=" & ContractID_AssDegel & ") AND ContractID<>" & ContractID_AssDegel & ")")
            ' All cards of those other contracts (DISTINCT). They are reassigned too, except those
            ' already in FesLiees.
            While Not (oRs.EoF)
                FesContratsLies.Add(oRs.Fields.Item("InsID").Value)
                oRs.MoveNext()
            End While

            'délinkage des FEs 
            SBOTools.AddLog("DegelContrat_Validation : Délinkage des FE", 4)

            'Init infos CS avant dégel
            If BDDContrat.GetByKey(ContractID_AssDegel) = False Then
                ' The transaction is already open at this point, so every early exit from here on
                ' rolls it back first.
                SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDeGelContrat_Validation : Impossible d'accéder au contrat de service numéro " & ContractID_AssDegel.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                SBOTools.AddLog("frmAssistantDeGelContrat_Validation : RollBack effectué", 3)
                Exit Sub
            End If
            ' Keeps the contract's original end date for the undo record.
            infosCS.Add("DateFin", BDDContrat.EndDate)

            'Dégel du contrat
            If SBOTools.GetValEditText(pFormUID, "DateFIN").ToString.Trim <> "" Then
                BDDContrat.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "DateFIN"))
                BDDContrat.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "DateFIN"))

                ' A new end date is copied to the header's user field and to every line, so that
                ' no line ends on a different date from the contract.
                For i As Integer = 0 To BDDContrat.Lines.Count - 1
                    BDDContrat.Lines.SetCurrentLine(i)
                    BDDContrat.Lines.EndDate = BDDContrat.EndDate
                Next i

            End If
            ' This first update saves only the dates. Status and customer are changed after the
            ' cards are unlinked.
            ret = BDDContrat.Update

            If ret <> 0 Then
                SBOcomp.GetLastError(errCode, errMsg)
                SBOTools.SetStatusBarMessage("LocaOne : Impossible de dégeler le contrat de service de location ! Err#" & errCode.ToString & ":" & errMsg, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                SBOTools.AddLog("frmAssistantDeGelContrat_Validation : RollBack effectué", 3)
                Exit Sub
            Else
                SBOTools.AddLog("DegelContrat_Validation : Mise à jour du contrat effectuée", 5)
            End If
            ' Every card is unlinked before the customer changes. The first failure rolls back
            ' everything done so far.
            For Each insID As Integer In FesLiees
                If SBOTools.UnLinkCustomerEquipmentCard(insID) = False Then
                    SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDeGelContrat_Validation : Erreur lors du UnLink de la FE " & insID.ToString & " : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    SBOTools.AddLog("frmAssistantDeGelContrat_Validation : RollBack effectué", 3)
                    Exit Sub
                End If
                clientsLies.Add(insID)
            Next
            SBOTools.AddLog("DegelContrat_Validation : Mise à jour du status du contrat à approuvé", 4)
            ' Reads the contract again after the unlink calls, so the status and customer update
            ' starts from the stored record.
            If BDDContrat.GetByKey(ContractID_AssDegel) = False Then
                SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDeGelContrat_Validation : Impossible d'accéder au contrat de service numéro " & ContractID_AssDegel.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                SBOTools.AddLog("frmAssistantDeGelContrat_Validation : RollBack effectué", 3)
                Exit Sub
            End If
            BDDContrat.Status = SAPbobsCOM.BoSvcContractStatus.scs_Approved
            BDDContrat.CustomerCode = cardCode
            ret = BDDContrat.Update

            If ret <> 0 Then
                SBOcomp.GetLastError(errCode, errMsg)
                SBOTools.SetStatusBarMessage("LocaOne : Impossible de dégeler le contrat de service de location ! Err#" & errCode.ToString & ":" & errMsg, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                SBOTools.AddLog("frmAssistantDeGelContrat_Validation : RollBack effectué", 3)
                Exit Sub
            Else
                SBOTools.AddLog("DegelContrat_Validation : Mise à jour du contrat effectuée", 5)
            End If
            SBOTools.AddLog("DegelContrat_Validation : Affectation des FE au nouveau Client", 4)
            ' Each card is reassigned. When UpdateFE rolls back, InTransaction becomes False and
            ' validation stops. Otherwise, the event row UpdateFE just wrote is registered for
            ' undo.
            For Each insID As Integer In FesLiees
                frmAssistantDeGelContrat_UpdateFE(insID, cardCode, pFormUID, infosFE)
                If Not SBOTools.InTransaction Then Exit Sub
                annulationDeGel.AddLastEvtFE()
            Next
            'mise à jour de la fiche équipement avec affectation du nouveau client 
            SBOTools.AddLog("DegelContrat_Validation : Traitement des FE des CS des FE associées au CS (affectation au nouveau client )", 4)
            For Each insID As Integer In FesContratsLies
                'Verification que la FE n'appartien pas au CS qui est dégelé
                If Not FesLiees.Contains(insID) Then
                    frmAssistantDeGelContrat_UpdateFE(insID, cardCode, pFormUID, infosFE)
                    If Not SBOTools.InTransaction Then Exit Sub
                    annulationDeGel.AddLastEvtFE()
                End If
            Next


            ' Hands the card and contract snapshots to the undo record, which must receive them
            ' before Save.
            annulationDeGel.setinfosFE(infosFE)

            annulationDeGel.setinfosCS(infosCS)

            ' Stores the alert text and date from the form on the contract's row, with single
            ' quotes doubled.
            oRs.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_AlerteTxt='" & SBOTools.GetValEditText(pFormUID, "tAlerteTex").Replace("'", "''") & "' , U_AlerteDate='" & SBOTools.GetValEditText(pFormUID, "tAlerteDat").Replace("'", "''") & "' where Code='" & ContractID_AssDegel.ToString & "'")



            'mise à jour des autres contrats de ces FEs actives du contrat
            SBOTools.AddLog("DegelContrat_Validation : Modification des contrats de ces FE", 4)
            For Each pCSID As Integer In csLies
                SBOTools.AddLog("DegelContrat_Validation : Modification du contrat " & pCSID.ToString, 4)
                If BDDContrat.GetByKey(pCSID) Then
                    BDDContrat.CustomerCode = cardCode
                    ' The return value of Update is not used. Success is judged by the company's
                    ' last error code right after the call, and a non-zero code rolls back.
                    BDDContrat.Update()

                    If SBOcomp.GetLastErrorCode <> 0 Then
                        SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDeGelContrat_Validation : Impossible de modifier le contrat " & pCSID.ToString & " : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        SBOTools.AddLog("frmAssistantDeGelContrat_Validation : RollBack effectué", 3)
                        Exit Sub
                    Else
                        SBOTools.AddLog("DegelContrat_Validation : Modification du contrat " & pCSID.ToString & " effectuée", 4)
                    End If

                End If

            Next

            'Relink des FEs 
            SBOTools.AddLog("DegelContrat_Validation : Relinkage des FE", 4)

            ' Cards are relinked only after the main and related contracts carry the new customer.
            ' Any failure rolls back the whole unfreeze.
            For Each insID As Integer In FesLiees
                If SBOTools.ReLinkCustomerEquipmentCard(insID) = False Then
                    SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDeGelContrat_Validation : Echec lors du relinkage de la FE " & insID.ToString & " : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    SBOTools.AddLog("frmAssistantDeGelContrat_Validation : RollBack effectué", 3)
                    Exit Sub
                End If
            Next

            Dim devisMarcheChange As New Hashtable

            SBOTools.AddLog("DegelContrat_Validation : Modification du devis modèle", 4)
            ' One pass per contract row in @IXVINOR_CONTRATSERVICE with this code. Each pass
            ' rewrites the model quotation referenced by that row.
            oRs.DoQuery("SELECT Code, U_NUMDEVIS FROM [@IXVINOR_CONTRATSERVICE] WHERE Code=" & ContractID_AssDegel)


            While Not oRs.EoF

                devis = CType(oRs.Fields.Item("U_NUMDEVIS").Value, String)
                annulationDeGel.AncienDevis = devis
                oRs2.DoQuery("select Address2, U_IXVINOR_Chantier,CardCode,DocDate, U_MARCHE from OQUT where DocNum='" & devis & "'")
                If Not oRs2.EoF Then
                    ' Snapshot of the quotation fields kept for undo. The Hashtable rejects
                    ' duplicate keys, so a second row in this loop would throw and be rolled back
                    ' by the catch.
                    infosDevis.Add("Address2", oRs2.Fields.Item(0).Value.ToString)
                    infosDevis.Add("U_IXVINOR_Chantier", oRs2.Fields.Item(1).Value.ToString)
                    infosDevis.Add("CardCode", oRs2.Fields.Item(2).Value.ToString)
                    infosDevis.Add("DocDate", oRs2.Fields.Item(3).Value)
                    infosDevis.Add("U_MARCHE", oRs2.Fields.Item(4).Value.ToString)
                End If
                annulationDeGel.InfosDevis = infosDevis

                'Modification du devis modèle
                NewNumQuotation = SBOTools.QuotationSuperUpdate(devis, cardCode, True, True, SBOTools.GetValComboBox(pFormUID, "cAgence"),
                                                                "U_IXVINOR_Chantier",
                                                                SBOTools.GetValEditText(pFormUID, "tNom"),
                                                                GetSoucheDevisModele("U_Souche"),
                                                                True,
                                                                False, "", "")
                ' QuotationSuperUpdate returns the quotation number to use from now on. An empty
                ' result, or a failure of the line-level site update on it, rolls back the whole
                ' unfreeze.
                If NewNumQuotation = "" OrElse Not UpdateQuotationLineChantierByDocNum(NewNumQuotation) Then
                    SBOTools.SetStatusBarMessage("LocaOne : Erreur lors de la modification du devis associé : " & SBOTools.LastErrorSource & " : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    SBOTools.AddLog("frmAssistantDeGelContrat_Validation : RollBack effectué", 3)
                    Exit Sub
                End If
                ' The update may produce a new quotation number. In that case the contract row is
                ' pointed at the new number, otherwise the old quotation stays referenced.
                If NewNumQuotation <> devis Then
                    SBOTools.AddLog("DegelContrat_Validation : Devis " & devis & " devenu " & NewNumQuotation, 5)

                    oRs2.DoQuery("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS=" & Objets.StrClean(NewNumQuotation) & " WHERE Code=" & oRs.Fields.Item("Code").Value.ToString)
                    SBOTools.AddLog("DegelContrat_Validation : Modification du devis modèle : nouveau devis créé", 4)
                Else
                    SBOTools.AddLog("DegelContrat_Validation : Modification du devis modèle : ancien devis conservé", 4)
                End If

                ' The chosen market is written onto the quotation that now serves as the model,
                ' whether it is the old one or the new one.
                oRs2.DoQuery("UPDATE OQUT SET U_MARCHE ='" & Objets.StrClean(ValeurMarche) & "' where DocNum=" & NewNumQuotation & "")

                'Mise en place d'une requete si changement de marché
                If changeMarche Then
                    ' Records the quotation to be opened after the commit so that its prices can
                    ' be checked under the new market.
                    devisMarcheChange.Add(NewNumQuotation, "Contrat n°" & ContractID_AssDegel)
                End If

                oRs.MoveNext()
            End While

            'Génération du contenu de la table des événements CS
            SBOTools.AddLog("DegelContrat_Validation : Création d'un événement dans IXVINOR_LOCAONE_EVTCS", 4)
            ' Contract event for the unfreeze, numbered max-plus-one like the equipment events and
            ' carrying the new customer set on BDDContrat.
            reqstr = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & (ContractID_AssDegel) & ", "
            reqstr += "'" & Objets.StrClean(BDDContrat.CustomerCode) & "', "
            reqstr += "'" & Format(Date.Now, "yyyyMMdd") & "',"
            reqstr += "'" & Format(Date.Now, "HHmm") & "',"
            reqstr += "4,"
            reqstr += "'" & Format(CType(cForm.DataSources.UserDataSources.Item("Date").Value, Date), "yyyyMMdd") & "',"
            reqstr += "'" & Objets.StrClean(cForm.DataSources.UserDataSources.Item("Commentair").Value.ToString) & "',"
            reqstr += "'',"
            reqstr += "'',"
            reqstr += "'',"
            reqstr += "'" & Objets.StrClean(SBOcomp.UserName) & "',"
            reqstr += "'" & Objets.StrClean(My.Computer.Name) & "'"
            reqstr += " FROM [@IXVINOR_LOCAONE_EVTCS]"
            SBOTools.AddLog("DegelContrat_Validation : " & reqstr, 6)
            oRs2.DoQuery(reqstr)
            ' Registers the contract event just written for undo.
            annulationDeGel.AddLastEvtCS()
            Dim oGrid As SAPbouiCOM.Grid = SBOApp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            Dim sel As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows

            'RAZ des stocks de valeurs
            frmSelectionModeleContrat.ResetParam()

            ' The undo record is saved inside the transaction, so it is committed or rolled back
            ' together with the unfreeze. Its number becomes the operation number.
            frmAssistantDegelContrat_NumOp = annulationDeGel.Save()
            'Mise à jour du sujet dans l'activité
            UpdateActivity(pFormUID, frmAssistantDegelContrat_NumOp)

            ' Commit point. Past this line InTransaction is False, so an exception in the steps
            ' below is only reported and the unfreeze stays in place.
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
            ' Runs after the commit, outside the transaction.
            UpdateDevisModeleContractID(ContractID_AssDegel)
            If changeMarche Then
                SBOApp.MessageBox("Le dégel du contrat a été effectué sur un marché différent. Veuillez vérifier les prix du devis modèle.", 1, "Ok", "", "")
                'Affichage des devis non-modifiés dont le marché correspond au contrat  
                '   + affichage du devis modèle associé au contrat
                For Each devisNumber As String In devisMarcheChange.Keys
                    ' Opens each quotation whose market changed. The returned form objects are
                    ' collected for the avenant form that may follow.
                    ListDevisOuverts.Add(frmDevis.OpenDevisUpdate(devisNumber, devisMarcheChange(devisNumber)))
                Next

            End If
            'Edition du bon
            SBOTools.AddLog("DegelContrat_Validation : Proposition d'édition de document", 5)
            ' Offers to generate the avenant through the model selection form. The form receives
            ' the new customer, the operation number and the quotations just opened.
            If SBOApp.MessageBox("Voulez-vous générer le document ""Avenant de Dégel de Contrat""?", 1, "Oui", "Non", "") = 1 Then
                SBOTools.AddLog("DegelContrat_Validation : Edition du document Avenant de dégel du contrat.", 4)
                frmSelectionModeleContrat.ListeOfFrmDevisToUpdate = ListDevisOuverts
                frmSelectionModeleContrat.CardCode = cardCode
                frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                frmSelectionModeleContrat.PrefixDoc = "Av_Degel"
                frmSelectionModeleContrat.Operation = annulationDeGel.NumOperation
                frmSelectionModeleContrat.insID = Nothing
                frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                ' Same contract as ContractID_AssDegel, read again from the selected grid row.
                frmSelectionModeleContrat.ContractID = oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(sel.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))
                Call frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)

            End If
            SBOTools.AddLog("DegelContrat_Validation : Correction des appels de service", 4)
            ' Runs after the commit. A failure is reported to the user, but the unfreeze itself
            ' remains in place.
            If Not SBOTools.CorrectServiceContractNextKey Then
                SBOTools.SetStatusBarMessage("LocaOne : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                SBOApp.MessageBox("Le degel du contrat a été effectué, mais la correction des appels de service a échouée. Merci de contacter votre support.", 1, "Ok", "", "")
            Else
                SBOTools.SetStatusBarMessage("LocaOne : Degel du contrat effectué.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                SBOApp.MessageBox("Degel du contrat effectué.", 1, "Ok", "", "")
            End If
            SBOTools.AddLog("DegelContrat_Validation : Fermeture de l'assistant.", 4)
            cForm.Close()

        Catch ex As Exception
            ' Rolls back only while the transaction is still open, because an exception raised
            ' after the commit finds nothing to undo.
            If (SBOTools.InTransaction = True) Then
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDeGelContrat_Validation : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            SBOTools.AddLog("frmAssistantDeGelContrat_Validation : RollBack effectué", 3)
        End Try
    End Sub
#End Region

End Module
