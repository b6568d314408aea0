' Drives a wizard form that exchanges one customer equipment card for another under rental. The
' user picks the card to replace in grid gSel1 and its replacement in gSel2, steps through panes
' with Suivant/Précédent, then confirms. Grid clicks keep per-grid sort state in module fields and
' enable the next button only when both grids have a selection. Confirmation calls
' frmAssistantEchange_Validation, which inside one transaction unlinks the contracts, swaps
' customer and site data between the cards, rebuilds the contracts, logs events and saves a
' cancellation record; after commit it offers the linked quote and an exchange amendment.
' frmAssistantEchange_Build_Avenant merges customer and contract data into a Word template.
Imports LorriNo
Imports ObsaTix
Imports Word = Microsoft.Office.Interop.Word

Module frmAssistantEchange

    Private Const frmAssistantEchange_NbEcran As Integer = 1

    Public MG2S_FAssECH_Count As Integer
    Public frmAssistantEchange_NumDoc As String
    Public frmAssistantEchange_CardCode As String
    Public frmAssistantEchange_TypeDocSource As String
    ''' <summary>
    ''' Customer code that validation writes onto the card being replaced and onto its warranty
    ''' contract (reassigned or newly created), taking both away from the renting customer.
    ''' </summary>
    Private frmAssistantEchange_ClientInt As String
    Private frmAssistantEchange_NumeroFicheEquipementSource As String = ""
    ''' <summary>
    ''' Card list restricted to active cards linked through CTR1 to a contract of service type 'R'
    ''' with U_TypeLoc 'L', whose restitution-request flag is not 'Y'. Column order matters: the
    ''' handlers read grid columns by index, 0 for the card id (insID), 3 for the internal serial
    ''' number and 5 for the customer code.
    ''' </summary>
    Public frmAssistantEchange_ReqSql1 As String = "select OINS.insID as '#', OINS.itemCode as 'Code Article', OINS.itemName as 'Description article', OINS.internalSN as 'Numero de série', OINS.manufSN as 'Num. série fabric.', customer as 'Code Client', custmrName as 'Intitulé Client', GroupName as 'Groupe du client' FROM OINS INNER JOIN CTR1 ON CTR1.InsID=OINS.InsID INNER JOIN OCTR ON OCTR.ContractID=CTR1.ContractID AND OCTR.SrvcType='R' INNER JOIN OCRD ON CardCode=customer INNER JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode WHERE OINS.Status='A' and OCTR.U_TypeLoc='L' AND ISNULL(OINS.U_IXVINOR_DmdRestitu,'')<>'Y'"
    ''' <summary>
    ''' Same columns in the same order as ReqSql1, but without the contract joins, so an active card
    ''' is listed whether or not it sits on a contract; the INNER JOINs to OCRD and OCRG still drop
    ''' cards whose customer or customer group has no row.
    ''' </summary>
    Public frmAssistantEchange_ReqSql2 As String = "select OINS.insID as '#', OINS.itemCode as 'Code Article', OINS.itemName as 'Description article', OINS.internalSN as 'Numero de série', OINS.manufSN as 'Num. série fabric.', customer as 'Code Client', custmrName as 'Intitulé Client', GroupName as 'Groupe du client' FROM OINS INNER JOIN OCRD ON CardCode=customer INNER JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode WHERE OINS.Status='A' and ISNULL(OINS.U_IXVINOR_DmdRestitu,'')<>'Y'"
    ''' <summary>
    ''' Sort state for gSel1: the id of the header column last clicked and a direction flag that
    ''' flips on each repeated click of that column; the gSel2 pair below works the same way.
    ''' </summary>
    Public frmAssistantEchange_gSel1_OrderBy As String = ""
    Public frmAssistantEchange_gSel1_SensOrderBy As Boolean = False
    Public frmAssistantEchange_gSel2_OrderBy As String = ""
    Public frmAssistantEchange_gSel2_SensOrderBy As Boolean = False
    ''' <summary>
    ''' Operation number returned by the cancellation record's Save during validation; it is passed
    ''' to UpdateActivity before commit.
    ''' </summary>
    Public frmAssistantEchange_NumOp As Integer

    ''' <summary>
    ''' Entry point for item events of this form: button and grid presses are dispatched by item id,
    ''' and closing the form saves its settings. Only the event types and item ids matched here are
    ''' handled, and pBubbleEvent is left as received, so the client carries on with its own
    ''' processing.
    ''' </summary>
    Public Sub frmAssistantEchange_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form

        Select Case pEvent.EventType

            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED

                Select Case pEvent.ItemUID
                    Case "gSel1" : frmAssistantEchange_gSel1_ItemPressed(pFormUID, pEvent)
                    Case "gSel2" : frmAssistantEchange_gSel2_ItemPressed(pFormUID, pEvent)
                    Case "bSuivant" : frmAssistantEchange_bSuivant_Click(pFormUID)
                    Case "bPrecedent" : frmAssistantEchange_bPrecedent_Click(pFormUID)
                    ' The filter buttons reload a grid through the same refresh used after a sort,
                    ' passing the grid number 1 or 2.
                    Case "bFiltrer1" : frmAssistantEchange_RefreshgSel(pFormUID, 1)
                    Case "bFiltrer2" : frmAssistantEchange_RefreshgSel(pFormUID, 2)
                End Select

            ' Form close is handled whatever item raised it.
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Saves the form's layout settings under the add-on's name when the form closes.
                FormSaveSettings("LocaOne", pFormUID, True, False)

        End Select

    End Sub

    ''' <summary>
    ''' Handles a click in the grid of the card to replace. A header click (Row = -1) changes the
    ''' sort and reloads the grid; a row click selects only that row and refreshes the details panel
    ''' with the row's customer code. Either way the next button is then re-evaluated against both
    ''' grids.
    ''' </summary>
    Public Sub frmAssistantEchange_gSel1_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)

        Dim oForm As SAPbouiCOM.Form
        Dim oItem As SAPbouiCOM.Item

        Try

            Dim oGrid1 As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("gSel1").Specific
            oForm = SBOforms.Item(pFormUID)

            ' Clicks in the row-header column are ignored entirely, including the button
            ' re-evaluation.
            If pEvent.ColUID <> "RowsHeader" Then

                If pEvent.Row = -1 Then

                    'Tri par ordre croissant / décroissant
                    If frmAssistantEchange_gSel1_OrderBy = pEvent.ColUID Then
                        ' Worked example: with OrderBy empty and the flag False, clicking column A
                        ' sets OrderBy to A; clicking A again flips the flag to True; clicking B
                        ' then sets OrderBy to B and keeps the flag True, so a new column inherits
                        ' the last direction.
                        frmAssistantEchange_gSel1_SensOrderBy = Not frmAssistantEchange_gSel1_SensOrderBy
                    Else
                        frmAssistantEchange_gSel1_OrderBy = pEvent.ColUID
                    End If
                    frmAssistantEchange_RefreshgSel(pFormUID, 1)

                Else

                    'Met à jour le panneau de détails
                    oGrid1.Rows.SelectedRows.Clear()
                    ' Clearing first keeps a single selected row, which validation relies on when
                    ' it reads SelectedRows.Item(0).
                    oGrid1.Rows.SelectedRows.Add(pEvent.Row)
                    ' Column 5 is the customer code in the grid's select; the event's row index is
                    ' passed straight to DataTable.GetValue.
                    Call ShowContratsConditionsSpecifics(oGrid1.DataTable.GetValue(5, pEvent.Row))

                End If

                ' Bouton Suivant actif s'il y a un client sélectionné

                If (oGrid1.Rows.SelectedRows.Count > 0 And CType(SBOforms.Item(pFormUID).Items.Item("gSel2").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Count > 0) Then
                    ' Reached only when both grids have a selected row; the plain And evaluates
                    ' both counts, so both grids are read on every click.
                    SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
                Else
                    SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
                End If

            End If

        Catch ex As Exception
            SetStatusBarMessage("LocaOne : frmAssistantEchange_gSel1_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    ''' <summary>
    ''' Mirror of the gSel1 handler for the replacement-card grid, with its own sort state and no
    ''' details panel refresh.
    ''' </summary>
    Public Sub frmAssistantEchange_gSel2_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)

        Dim oForm As SAPbouiCOM.Form
        Dim oItem As SAPbouiCOM.Item

        Try
            oForm = SBOforms.Item(pFormUID)
            Dim oGrid2 As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("gSel2").Specific

            If pEvent.ColUID <> "RowsHeader" Then

                If pEvent.Row = -1 Then

                    'Tri par ordre croissant / décroissant
                    If frmAssistantEchange_gSel2_OrderBy = pEvent.ColUID Then
                        frmAssistantEchange_gSel2_SensOrderBy = Not frmAssistantEchange_gSel2_SensOrderBy
                    Else
                        frmAssistantEchange_gSel2_OrderBy = pEvent.ColUID
                    End If
                    ' Reloads grid 2 with the updated sort column and direction.
                    frmAssistantEchange_RefreshgSel(pFormUID, 2)

                Else

                    ' Single-row selection, as for gSel1, so validation reads exactly the clicked
                    ' row.
                    oGrid2.Rows.SelectedRows.Clear()
                    oGrid2.Rows.SelectedRows.Add(pEvent.Row)

                End If

                ' Bouton Suivant actif s'il y a un client sélectionné

                If (oGrid2.Rows.SelectedRows.Count > 0 And CType(SBOforms.Item(pFormUID).Items.Item("gSel1").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Count > 0) Then
                    ' Same rule as in the gSel1 handler: both grids need a selection for Next to
                    ' be active.
                    SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
                Else
                    SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
                End If

            End If

        Catch ex As Exception
            SetStatusBarMessage("LocaOne : frmAssistantEchange_gSel2_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    ''------------------------------------------------------------------------
    '' Bouton Suivant

    Public Sub frmAssistantEchange_bSuivant_Click(ByVal pFormUID As String)

        ' Next/Finish button: below pane 1 it advances one pane and relabels the button Terminer
        ' once pane 1 is reached; at pane 1 or above it asks for confirmation, naming both serial
        ' numbers, and runs validation when the user answers Oui.
        Dim oForm As SAPbouiCOM.Form
        Dim oItem As SAPbouiCOM.Item

        Dim oGrid As SAPbouiCOM.Grid
        Dim oSelect As SAPbouiCOM.SelectedRows
        Dim i As Integer
        Dim sMess As String
        Dim MyRes As Integer

        ' Any press enables Previous, including the final confirmation press.
        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True

        ' Worked example: from pane 0 the first press moves to pane 1 and relabels the button
        ' Terminer; the next press falls into the confirmation branch.
        If SBOforms.Item(pFormUID).PaneLevel < 1 Then

            SBOforms.Item(pFormUID).PaneLevel += 1

            If SBOforms.Item(pFormUID).PaneLevel = 1 Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If

        Else 'Validation

            'Demande confirmation
            sMess = "Confirmez-vous l'échange du numero de série "
            ' Column 3 is the internal serial number. i is never assigned here, so it stays 0 and
            ' the first selected row in row order is read; with single-row selection that is the
            ' only one.
            oGrid = SBOapp.Forms.Item(pFormUID).Items.Item("gSel1").Specific
            oSelect = oGrid.Rows.SelectedRows
            If oSelect.Count > 0 Then
                sMess &= oGrid.DataTable.GetValue(3, oSelect.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString
            End If
            sMess &= " par le n° "
            oGrid = SBOapp.Forms.Item(pFormUID).Items.Item("gSel2").Specific
            oSelect = oGrid.Rows.SelectedRows
            If oSelect.Count > 0 Then
                sMess &= oGrid.DataTable.GetValue(3, oSelect.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString
            End If
            sMess &= " ?"

            ' MessageBox returns the 1-based index of the pressed button, with the first button as
            ' default, so 1 means Oui.
            MyRes = SBOapp.MessageBox(sMess, 1, "Oui", "Non")

            If MyRes = 1 Then
                Call frmAssistantEchange_Validation(pFormUID)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Previous button: above pane 1 it steps back one pane, restores the Suivant caption and
    ''' disables itself once pane 1 is reached; at pane 1 or below it only disables itself and
    ''' leaves the pane unchanged.
    ''' </summary>
    Public Sub frmAssistantEchange_bPrecedent_Click(ByVal pFormUID As String)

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

    ''' <summary>
    ''' Exchange variant that swaps customer codes only. It loads both cards by id and requires a
    ''' rental contract for the replaced card and a warranty contract for each card, exiting with a
    ''' status message if any is missing; it then moves the replaced card and its warranty contract
    ''' to the internal customer and gives the replacement card and its warranty contract the former
    ''' renting customer. No transaction is opened here, so each Update is written as it runs, and
    ''' each card's event row is inserted only after that card's Update returns 0.
    ''' </summary>
    Public Sub frmOldAssistantEchange_Validation(ByVal pFormUID As String)


        Dim ClientLocationRemplacee As String
        Dim FicheEquipementATremplacer As String
        Dim FicheEquipementdeRemplacement As String
        Dim ActNotes As String
        Dim NumOperation As Integer
        Dim ActCreation As Integer
        Dim oServContr As SAPbobsCOM.ServiceContracts
        Dim oServContr_E As SAPbobsCOM.ServiceContracts
        Dim oServContr_G As SAPbobsCOM.ServiceContracts
        Dim oServContrGar As SAPbobsCOM.ServiceContracts
        Dim oFetoReplace As SAPbobsCOM.CustomerEquipmentCards
        Dim oFeReplace As SAPbobsCOM.CustomerEquipmentCards
        Dim sSQL As String = ""
        Dim CodeModele As String
        Dim iRes As Integer
        Dim oForm As SAPbouiCOM.Form
        Dim oItems As SAPbouiCOM.Items
        Dim oGrid1 As SAPbouiCOM.Grid
        Dim oGrid2 As SAPbouiCOM.Grid
        Dim ClientFicheEquipement As String = ""
        Dim Ligne As Integer = 0
        Dim oRecordSet As SAPbobsCOM.Recordset

        Try

            Call AddLog("frmOldAssistantEchange_Validation : Début", 3)
            ' One recordset is reused for every lookup and event insert; each DoQuery replaces the
            ' previous result, so values must be read before the next query.
            oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oForm = SBOforms.Item(pFormUID)
            oItems = oForm.Items

            oFeReplace = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            oFetoReplace = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)

            oServContr = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            oServContr_E = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            oServContr_G = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

            ' Card ids come from column 0 of each grid's DataTable, mapping the selected grid row
            ' through GetDataTableRowIndex so a sorted grid still yields the matching DataTable
            ' row.
            oGrid1 = oItems.Item("gSel1").Specific
            ' Récupère la ligne de la fiche équipement à remplacer
            FicheEquipementATremplacer = oGrid1.DataTable.GetValue(0, oGrid1.GetDataTableRowIndex(oGrid1.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))
            ' Cible la fiche équipement
            If oFeToReplace.GetByKey(FicheEquipementATremplacer) = False Then
                SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : Impossible d'accéder à la fiche équipement à remplacer !", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Exit Sub
            End If

            oGrid2 = oItems.Item("gSel2").Specific
            ' Récupère la ligne de la fiche équipement de remplacement
            FicheEquipementdeRemplacement = oGrid2.DataTable.GetValue(0, oGrid2.GetDataTableRowIndex(oGrid2.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))
            ' Cible la fiche équipement 
            If oFeReplace.GetByKey(FicheEquipementdeRemplacement) = False Then
                SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : Impossible d'accéder à la fiche équipement de remplacement !", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Exit Sub
            End If

            ' Trouve le numéro de location sur la fiche qui doit être remplacé
            oRecordSet.DoQuery("SELECT CTR1.ContractID FROM CTR1 LEFT JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE SrvcType='R' AND insID=" & FicheEquipementATremplacer.ToString)
            ' In these lookups 'R' contracts are treated as the rental contract and 'W' as the
            ' warranty contract; only the first matching row is used.
            If oRecordSet.EoF Then
                SetStatusBarMessage("LocaOne : Impossible de mettre à jour le contrat de location de l'équipement à remplacer : contrat introuvable.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Exit Sub
            End If

            ' Pointe sur le contrat de location de la fiche qui doit etre remplacé
            If Not oServContr.GetByKey(oRecordSet.Fields.Item("ContractID").Value) Then
                SetStatusBarMessage("LocaOne : Impossible de mettre à jour le contrat de location de l'équipement à remplacer : contrat inaccessible.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Exit Sub
            End If

            ' Trouve le contrat de garantie de la fiche qui doit être remplacé
            oRecordSet.DoQuery("SELECT CTR1.ContractID FROM CTR1 LEFT JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE SrvcType='W' AND insID=" & FicheEquipementATremplacer.ToString)
            If oRecordSet.EoF Then
                SetStatusBarMessage("LocaOne : Impossible de mettre à jour le contrat de garantie de l'équipement à remplacer : contrat introuvable.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Exit Sub
            End If

            ' Pointe sur le contrat de garantie de la fiche qui doit être remplacée
            If Not oServContr_E.GetByKey(oRecordSet.Fields.Item("ContractID").Value) Then
                SetStatusBarMessage("LocaOne : Impossible de mettre à jour le contrat de garantie de l'équipement à remplacer : contrat inaccessible.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Exit Sub
            End If

            ' Trouve le contrat de garantie de la fiche de remplacement
            oRecordSet.DoQuery("SELECT CTR1.ContractID FROM CTR1 LEFT JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE SrvcType='W' AND insID=" & FicheEquipementdeRemplacement.ToString)
            If oRecordSet.EoF Then
                SetStatusBarMessage("LocaOne : Impossible de mettre à jour le contrat de garantie de l'équipement de remplacement : contrat introuvable.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Exit Sub
            End If

            ' Pointe sur le contrat de garantie de la fiche de remplacement
            If Not oServContr_G.GetByKey(oRecordSet.Fields.Item("ContractID").Value) Then
                SetStatusBarMessage("LocaOne : Impossible de mettre à jour le contrat de garantie de l'équipement de remplacement : contrat inaccessible.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Exit Sub
            End If

            ' Trouve la ligne de l'appareil de location retiré
            sSQL = "SELECT Line FROM CTR1 WHERE ContractID=" & oServContr.ContractID.ToString & " AND insID=" & FicheEquipementATremplacer.ToString
            ' Looks up the card's line on the rental contract; when none is found only a message
            ' is shown and the exchange goes on with Ligne left at 0.
            oRecordSet.DoQuery(sSQL)
            If oRecordSet.EoF Then
                SetStatusBarMessage("LocaOne : Impossible de mettre à jour le contrat de location de la fiche équipement à remplacer : ligne introuvable.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Else
                Ligne = oRecordSet.Fields.Item("Line").Value
            End If

            ' Captures the renting customer before the card's CustomerCode is overwritten on the
            ' next line; the event rows and the replacement card both use this captured value.
            ClientLocationRemplacee = oFeToReplace.CustomerCode
            oFetoReplace.CustomerCode = frmAssistantEchange_ClientInt

            ' Ajoute une ligne dans la table événement fiche équipement pour la concernant
            sSQL = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & FicheEquipementATremplacer & ", "
            sSQL &= "'" & StrClean(ClientLocationRemplacee) & "', "
            ' Entry date and time are stored as yyyyMMdd and HHmm text, for example 9:05 gives
            ' 0905; U_Date1 below is the operation date from the form's Date field in the same
            ' eight-digit format.
            sSQL &= "'" & Format(Date.Now, "yyyyMMdd") & "',"
            sSQL &= "'" & Format(Date.Now, "HHmm") & "',"
            ' Nature 6 is the value given to every exchange event row in this module.
            sSQL &= "6,"
            sSQL &= "'" & Format(CDate(SBOForms.Item(pFormUID).DataSources.UserDataSources.Item("Date").Value), "yyyyMMdd") & "',"
            ' The form comment fills Libelle1, Libelle2 stays empty, and Libelle3 and Libelle4
            ' carry the replaced and replacement serial numbers.
            sSQL &= "'" & StrClean(SBOForms.Item(pFormUID).DataSources.UserDataSources.Item("Commentair").Value.ToString) & "',"
            sSQL &= "'',"
            sSQL &= "'" & StrClean(oFeToReplace.InternalSerialNum) & "',"
            sSQL &= "'" & StrClean(oFeReplace.InternalSerialNum) & "',"
            sSQL &= "'" & StrClean(SBOcomp.UserName) & "',"
            sSQL &= "'" & StrClean(My.Computer.Name) & "'"
            sSQL &= " FROM [@IXVINOR_LOCAONE_EVTFE]"
            ' Writes the card with its new customer; on failure the procedure stops before its
            ' event row is inserted.
            iRes = oFetoReplace.Update()
            If iRes <> 0 Then
                SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : " & "La mise à jour de la fiche équipement à remplacer a échouée :" & " " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Exit Sub
            End If
            oRecordSet.DoQuery(sSQL)

            ' repositionne le contrat de garantie sur la nouvelle fiche à remplacer
            oServContr_E.CustomerCode = frmAssistantEchange_ClientInt

            ' A failed warranty contract update only shows a message; the exchange carries on with
            ' the replacement card.
            iRes = oServContr_E.Update()
            If iRes <> 0 Then SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : Mise à jour du contrat de garantie de l'équipement à remplacer impossible : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)

            ' The replacement card takes over the former renting customer captured above.
            oFeReplace.CustomerCode = ClientLocationRemplacee

            ' Ajoute une ligne dans l'historique de la nouvelle fiche équipement
            sSQL = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & FicheEquipementdeRemplacement.ToString & ", "
            sSQL &= "'" & StrClean(ClientLocationRemplacee) & "', "
            sSQL &= "'" & Format(Date.Now, "yyyyMMdd") & "',"
            sSQL &= "'" & Format(Date.Now, "HHmm") & "',"
            sSQL &= "6,"
            sSQL &= "'" & Format(CDate(SBOForms.Item(pFormUID).DataSources.UserDataSources.Item("Date").Value), "yyyyMMdd") & "',"
            sSQL &= "'" & StrClean(SBOForms.Item(pFormUID).DataSources.UserDataSources.Item("Commentair").Value.ToString) & "',"
            sSQL &= "'',"
            sSQL &= "'" & StrClean(oFeToReplace.InternalSerialNum) & "',"
            sSQL &= "'" & StrClean(oFeReplace.InternalSerialNum) & "',"
            sSQL &= "'" & StrClean(SBOcomp.UserName) & "',"
            sSQL &= "'" & StrClean(My.Computer.Name) & "'"
            sSQL &= " FROM [@IXVINOR_LOCAONE_EVTFE]"
            iRes = oFeReplace.Update()
            If iRes <> 0 Then
                SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : " & "La mise à jour de la fiche équipement de remplacement a échouée :" & " " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Exit Sub
            End If
            oRecordSet.DoQuery(sSQL)

            ' Repositionne  la nouvelle fiche équipement sur le contrat de gar
            oServContr_G.CustomerCode = ClientLocationRemplacee

            iRes = oServContr_G.Update()
            If iRes <> 0 Then SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : Mise à jour du contrat de garantie de l'équipement de remplacement impossible : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)

            ' Message de confirmation
            oForm.Close()
            ' The form is closed before the success message is shown.
            SetStatusBarMessage("LocaOne : Echange effectué.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            SBOapp.MessageBox("Echange effectué.")

        Catch ex As Exception
            SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : " & ex.Message & " (" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub

    ''' <summary>
    ''' Full exchange. It checks the form inputs, refuses cards with open service calls, gathers the
    ''' rental and warranty contracts and hands everything to the cancellation object; then inside a
    ''' transaction it unlinks the contracts and both cards, swaps customer, model, agency and site
    ''' data between the cards, rebuilds the rental contract with the replacement card, reassigns or
    ''' splits the warranty contracts and saves the cancellation record. After commit it opens the
    ''' linked quote, offers the amendment, drops the link backups and corrects the service contract
    ''' counter.
    ''' </summary>
    Public Sub frmAssistantEchange_Validation(ByVal pFormUID As String)

        Dim ClientLocationRemplacee As String
        Dim ClientLocationRemplacante As String
        Dim FicheEquipementATremplacer As Integer
        Dim FicheEquipementdeRemplacement As Integer
        Dim ActNotes As String
        Dim ActCreation As Integer
        Dim oServContr As SAPbobsCOM.ServiceContracts
        Dim oServContr_E As SAPbobsCOM.ServiceContracts
        Dim oServContr_G As SAPbobsCOM.ServiceContracts
        Dim oServContr_G_N As SAPbobsCOM.ServiceContracts
        Dim oFetoReplace As SAPbobsCOM.CustomerEquipmentCards
        Dim oFeReplace As SAPbobsCOM.CustomerEquipmentCards
        Dim sSQL As String = ""
        Dim ContractIDlocation As Integer
        Dim CodeModele As String
        Dim iRes As Integer
        Dim oForm As SAPbouiCOM.Form
        Dim oItems As SAPbouiCOM.Items
        Dim oGrid1 As SAPbouiCOM.Grid
        Dim oGrid2 As SAPbouiCOM.Grid
        Dim ClientFicheEquipement As String = ""
        Dim ContractIDgarantie_FEremplacee As Integer
        Dim ContractIDgarantie_FEremplacante As Integer
        Dim Ligne As Integer = 0

        ' Ids of the other cards sharing a warranty contract with the replaced or replacement
        ' card; each list is set to Nothing when its card has no warranty contract or is alone on
        ' it, and Nothing later selects reassignment plus automatic relink instead of creating a
        ' new contract.
        Dim ListeCSfilsFEremplacee As New Collection
        Dim ListeCSfilsFEremplacante As New Collection
        ' Card ids on the rental contract other than the replaced card, used to rebuild that
        ' contract's lines after unlinking.
        Dim ListeFEfilsCSlocation As New Collection
        ' Receives the contract and card ids, snapshots and event rows of this operation; its Save
        ' returns the operation number.
        Dim oClsAnnulEchangeLD As clsAnnulEchangeLD = New clsAnnulEchangeLD
        ' Quote forms opened after commit, handed over to the amendment template selection.
        Dim ListeOfFrmDevisToUpdate As New Collection
        Dim oRecordSet As SAPbobsCOM.Recordset

        Try

            Call AddLog("Echange_Validation : Début", 4)

            ' The operation date is required; it is later parsed with CDate for U_Date1 of every
            ' event row.
            If GetValEditText(pFormUID, "Date") = "" Then
                Call AddLog("Echange_Validation : Date non valide", 3)
                SBOApp.MessageBox("Veuillez renseigner la date de l'opération")
                Exit Sub
            End If

            ' The internal-agency combo is required only when internal agency management is on;
            ' otherwise a selection, if any, is still applied to the replaced card further down.
            If GestionAgencesInternes() = True Then
                If DirectCast(SBOForms.Item(pFormUID).Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then
                    Call AddLog("Echange_Validation : Agence interne non valide", 3)
                    SBOApp.MessageBox("Veuillez renseigner une agence interne")
                    Exit Sub
                End If
            End If

            ' One recordset serves every lookup and insert below; each DoQuery replaces the
            ' previous result.
            oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oForm = SBOforms.Item(pFormUID)
            oItems = oForm.Items

            oFeReplace = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            oFetoReplace = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)

            oServContr = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            oServContr_E = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            oServContr_G = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

            ' Récupère la ligne de la fiche équipement à remplacer
            oGrid1 = oItems.Item("gSel1").Specific
            ' Ids are Integers here, so column 0 must hold a numeric card id; grid rows are mapped
            ' through GetDataTableRowIndex so a sorted grid still gives the matching DataTable
            ' row.
            FicheEquipementATremplacer = oGrid1.DataTable.GetValue(0, oGrid1.GetDataTableRowIndex(oGrid1.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))

            ' Récupère la ligne de la fiche équipement de remplacement
            oGrid2 = oItems.Item("gSel2").Specific
            FicheEquipementdeRemplacement = oGrid2.DataTable.GetValue(0, oGrid2.GetDataTableRowIndex(oGrid2.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))

            '' Si un appel de service est en cours sur la FE à remplacer ou la FE de remplacement
            '' il est impossible de faire l'échange

            If checkServicesCallsOnFE(FicheEquipementATremplacer.ToString) Then
                ' Both service-call checks run before any write or transaction, so a refusal
                ' leaves nothing to roll back.
                Call AddLog("Echange_Validation : " & "Validation impossible, un appel de service existe sur la FE " & FicheEquipementATremplacer.ToString, 3)
                SBOApp.MessageBox("Validation impossible, un appel de service existe sur cette FE")
                Exit Sub
            End If

            If checkServicesCallsOnFE(FicheEquipementdeRemplacement.ToString) Then
                Call AddLog("Echange_Validation : " & "Validation impossible, un appel de service existe sur la FE " & FicheEquipementdeRemplacement.ToString, 3)
                SBOApp.MessageBox("Validation impossible, un appel de service existe sur cette FE")
                Exit Sub
            End If

            ' Trouve le numéro de location sur la fiche qui doit être remplacé
            oRecordSet.DoQuery("SELECT CTR1.ContractID FROM CTR1 LEFT JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE SrvcType='R' AND insID=" & FicheEquipementATremplacer.ToString)
            ' Without a rental ('R') contract on the replaced card nothing is changed; only the
            ' first matching contract is used.
            If oRecordSet.EoF Then
                Call AddLog("Echange_Validation : " & "Impossible de mettre à jour le contrat de location de l'équipement à remplacer : contrat introuvable.", 3)
                SetStatusBarMessage("LocaOne : Impossible de mettre à jour le contrat de location de l'équipement à remplacer : contrat introuvable.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Exit Sub
            Else
                ' The rental contract id and both card ids go to the cancellation object before
                ' anything is modified.
                ContractIDlocation = CInt(oRecordSet.Fields.Item("ContractID").Value)
                oClsAnnulEchangeLD.ContractID_Location = CInt(ContractIDlocation.ToString)
                oClsAnnulEchangeLD.InsID_Remplacee = CInt(FicheEquipementATremplacer.ToString)
                oClsAnnulEchangeLD.InsID_Remplacante = CInt(FicheEquipementdeRemplacement.ToString)

                ' Liste les enregistrements liés au contrat d'échange
                oClsAnnulEchangeLD.AddElements(CStr(ContractIDlocation), clsAnnulation.enTypeElement.ContratDeService)
                ' Liste les autres enregistrements liés, via les fiches équipement et contrats d'échange
                oRecordSet.DoQuery("select ContractID, InsID from CTR1 where INSID in(select Insid from CTR1 where ContractID=" & ContractIDlocation.ToString & ")")
                ' Registers every contract holding any card of the rental contract, and each such
                ' card, with the cancellation object; a card or contract reached through several
                ' rows may be passed more than once.
                Do While Not oRecordSet.EoF

                    oClsAnnulEchangeLD.AddElements(oRecordSet.Fields.Item(0).Value.ToString, clsAnnulation.enTypeElement.ContratDeService)
                    oClsAnnulEchangeLD.AddElements(oRecordSet.Fields.Item(1).Value.ToString, clsAnnulation.enTypeElement.FicheEquipement)

                    oRecordSet.MoveNext()
                Loop
                ' The replacement card and every contract it sits on, of any service type, are
                ' registered too.
                oClsAnnulEchangeLD.AddElements(FicheEquipementdeRemplacement.ToString, clsAnnulation.enTypeElement.FicheEquipement)
                ' Ajout prise en compte annulation CS garantie fiche équipement remplacement
                oRecordSet.DoQuery("select ContractID from CTR1 where INSID =" & FicheEquipementdeRemplacement.ToString)
                Do While Not oRecordSet.EoF
                    oClsAnnulEchangeLD.AddElements(oRecordSet.Fields.Item(0).Value.ToString, clsAnnulation.enTypeElement.ContratDeService)
                    oRecordSet.MoveNext()
                Loop

            End If

            ' Trouve le contrat de garantie de la fiche qui doit être remplacé
            oRecordSet.DoQuery("SELECT CTR1.ContractID FROM CTR1 LEFT JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE SrvcType='W' AND insID=" & FicheEquipementATremplacer.ToString)
            ' -1 marks "no warranty contract" and is tested before every later use of this id.
            If oRecordSet.EoF Then
                ContractIDgarantie_FEremplacee = -1
                ListeCSfilsFEremplacee = Nothing
            Else
                ContractIDgarantie_FEremplacee = CInt(oRecordSet.Fields.Item("ContractID").Value)
                ' Other cards on the same warranty contract; an empty result leaves the list
                ' Nothing, meaning the contract covers only this card. Example: a contract
                ' covering cards 10, 11 and 12 with card 10 replaced yields the list 11, 12.
                oRecordSet.DoQuery("SELECT Insid FROM CTR1 where ContractID=" & ContractIDgarantie_FEremplacee.ToString & " and Insid<>" & FicheEquipementATremplacer.ToString)
                If oRecordSet.EoF Then
                    ListeCSfilsFEremplacee = Nothing
                Else
                    Do While Not oRecordSet.EoF
                        ListeCSfilsFEremplacee.Add(oRecordSet.Fields.Item("insID").Value.ToString)
                        oRecordSet.MoveNext()
                    Loop
                End If
            End If
            oClsAnnulEchangeLD.AncienContratGarantieFEremplacee = ContractIDgarantie_FEremplacee

            ' The replaced card's new warranty contract defaults to its current one and is
            ' overwritten only if a new contract is created for it below.
            oClsAnnulEchangeLD.NouveauContratGarantieFEremplacee = ContractIDgarantie_FEremplacee

            ' Trouve le contrat de garantie de la fiche de remplacement
            oRecordSet.DoQuery("SELECT CTR1.ContractID FROM CTR1 LEFT JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE SrvcType='W' AND insID=" & FicheEquipementdeRemplacement.ToString)
            If oRecordSet.EoF Then
                ContractIDgarantie_FEremplacante = -1
                ListeCSfilsFEremplacante = Nothing
            Else
                ContractIDgarantie_FEremplacante = CInt(oRecordSet.Fields.Item("ContractID").Value)
                oRecordSet.DoQuery("SELECT Insid FROM CTR1 where CTR1.ContractID=" & ContractIDgarantie_FEremplacante.ToString & " and InsId<>" & FicheEquipementdeRemplacement.ToString)
                If oRecordSet.EoF Then
                    ListeCSfilsFEremplacante = Nothing
                Else
                    Do While Not oRecordSet.EoF
                        ListeCSfilsFEremplacante.Add(oRecordSet.Fields.Item("insID").Value.ToString)
                        oRecordSet.MoveNext()
                    Loop
                End If
            End If
            ' No default is set for the replacement card's new warranty contract; it is assigned
            ' only when one is created.
            oClsAnnulEchangeLD.AncienContratGarantieFEremplacante = ContractIDgarantie_FEremplacante

            ' Démarre une transaction
            StartTransaction()

            ' Sauvegarder les FE du contrat de location autre que la FE à échanger
            Call AddLog("Echange_Validation : Sauvegarde des autres FE du contrat de loc.", 4)
            ' Read before any unlinking so the cards that stay on the rental contract are known
            ' when its lines are rebuilt later.
            oRecordSet.DoQuery("SELECT ItemCode, InsID FROM CTR1 WHERE ContractID=" & ContractIDlocation.ToString & " AND InsID<>" & FicheEquipementATremplacer.ToString)
            Do While Not oRecordSet.EoF
                ListeFEfilsCSlocation.Add(oRecordSet.Fields.Item("InsId").Value.ToString)
                oRecordSet.MoveNext()
            Loop

            ' Délink
            Call AddLog("Echange_Validation : Délinkage", 4)

            Call AddLog("Echange_Validation : a. Délinkage de ContractIDlocation", 5)
            ' Unlinking runs in a fixed order: rental contract, the two warranty contracts, then
            ' both cards; each failure reports LastErrorString and LastErrorSource, rolls back and
            ' exits.
            If Not UnLinkServiceContract(CStr(ContractIDlocation)) Then
                SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : " & LastErrorString & " (source=" & LastErrorSource & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Call AddLog("frmAssistantEchange_Validation : " & "RollBack effectué", 3)
                Exit Sub
            End If

            Call AddLog("Echange_Validation : a. Délinkage de ContractIDgarantie_FE1", 5)
            ' Warranty contracts are unlinked only when they exist, that is when the id is not -1.
            If ContractIDgarantie_FEremplacee <> -1 Then
                If Not UnLinkServiceContract(CStr(ContractIDgarantie_FEremplacee)) Then
                    SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : " & LastErrorString & " (source=" & LastErrorSource & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Call AddLog("frmAssistantEchange_Validation : " & "RollBack effectué", 3)
                    Exit Sub
                End If
            End If

            Call AddLog("Echange_Validation : a. Délinkage de ContractIDgarantie_FE2", 5)
            If ContractIDgarantie_FEremplacante <> -1 Then
                If Not UnLinkServiceContract(CStr(ContractIDgarantie_FEremplacante)) Then
                    SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : " & LastErrorString & " (source=" & LastErrorSource & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Call AddLog("frmAssistantEchange_Validation : " & "RollBack effectué", 3)
                    Exit Sub
                End If
            End If

            Call AddLog("Echange_Validation : b. Délinkage de insID_FE1", 5)
            ' Both cards are unlinked after their contracts and before any of their fields change.
            If Not UnLinkCustomerEquipmentCard(FicheEquipementATremplacer) Then
                SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : " & LastErrorString & " (source=" & LastErrorSource & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Call AddLog("frmAssistantEchange_Validation : " & "RollBack effectué", 3)
                Exit Sub
            End If

            Call AddLog("Echange_Validation : b. Délinkage de insID_FE2", 5)
            If Not UnLinkCustomerEquipmentCard(FicheEquipementdeRemplacement) Then
                SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : " & LastErrorString & " (source=" & LastErrorSource & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Call AddLog("frmAssistantEchange_Validation : " & "RollBack effectué", 3)
                Exit Sub
            End If

            ' Mettre à jour FE
            Call AddLog("Echange_Validation : Délinkage effectué", 4)
            Call AddLog("Echange_Validation : Mise a jour de la FE à remplacer (" & FicheEquipementATremplacer.ToString & ")", 4)
            ' Loads the replaced card and snapshots it into the cancellation object before any
            ' field is changed, so the snapshot holds the original values.
            oFetoReplace.GetByKey(FicheEquipementATremplacer)
            'Ajout prise en compte Annulation
            oClsAnnulEchangeLD.SaveInfoFE(FicheEquipementATremplacer, oFetoReplace)
            ' Sauvegarde informations de la FE à remplacer

            CodeModele = oFetoReplace.UserFields.Fields.Item("U_Marche").Value
            ' The model code is taken from the replaced card and cleared there; it moves to the
            ' replacement card below, or is cleared there too when empty.
            oFetoReplace.UserFields.Fields.Item("U_Marche").SetNullValue()

            ' Customer, agency and site address are captured before the customer is switched; all
            ' of them go to the replacement card.
            ClientLocationRemplacee = oFetoReplace.CustomerCode
            ' Ajout pris en compte Agence FE à remplacer
            Dim AgenceFEremplacee As String = oFetoReplace.UserFields.Fields.Item("U_IXVINOR_Agence").Value
            Dim Chantier As String = oFetoReplace.InstallLocation
            Dim Rue As String = oFetoReplace.Street
            Dim Code_Postal As String = oFetoReplace.Block
            Dim Ville_Postal As String = oFetoReplace.ZipCode
            Dim Cantons_Postal As String = oFetoReplace.City
            Dim Region_Postal As String = oFetoReplace.County
            Dim Pays_Postal As String = oFetoReplace.CountryCode
            Dim Departement_Postal As String = oFetoReplace.StateCode
            ' The replaced card goes to the internal customer.
            oFetoReplace.CustomerCode = frmAssistantEchange_ClientInt

            ' With no agency selected the replaced card keeps its internal agency field unchanged.
            If DirectCast(oForm.Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then
            Else
                oFetoReplace.UserFields.Fields.Item("U_IXVINOR_AgenceInt").Value = CType(oForm.Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected.Value
            End If


            ' Ajoute une ligne dans la table événement fiche équipement pour la concernant
            Call AddLog("Echange_Validation : Création de l'événement dans IXVINOR_LOCAONE_EVTFE", 5)

            ' Mise à jour de la table @MG2S_LOCAONE_EVTFE
            sSQL = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & FicheEquipementATremplacer.ToString & ", "
            ' Same numbering rule as the other event inserts (largest numeric Code plus one), with
            ' U_ContractID set to the rental contract; it runs before the card update but inside
            ' the transaction, so a rollback removes it.
            sSQL &= "'" & StrClean(ClientLocationRemplacee) & "', "
            sSQL &= "'" & Format(Date.Now, "yyyyMMdd") & "',"
            sSQL &= "'" & Format(Date.Now, "HHmm") & "',"
            sSQL &= "6,"
            sSQL &= "'" & Format(CDate(SBOForms.Item(pFormUID).DataSources.UserDataSources.Item("Date").Value), "yyyyMMdd") & "',"
            sSQL &= "'" & StrClean(SBOForms.Item(pFormUID).DataSources.UserDataSources.Item("Commentair").Value.ToString) & "',"
            sSQL &= "'',"
            sSQL &= "'" & StrClean(oFetoReplace.InternalSerialNum) & "',"
            sSQL &= "'" & StrClean(oFeReplace.InternalSerialNum) & "',"
            sSQL &= "'" & StrClean(SBOcomp.UserName) & "',"
            sSQL &= "'" & StrClean(My.Computer.Name) & "',"
            sSQL &= ContractIDlocation.ToString
            sSQL &= " FROM [@IXVINOR_LOCAONE_EVTFE]"
            oRecordSet.DoQuery(sSQL)

            ' Sauvegarde du dernier événement
            oClsAnnulEchangeLD.AddLastEvtFE()

            Call AddLog("Echange_Validation : " & sSQL, 6)

            ' Mise à jour de la fiche équipement
            iRes = oFetoReplace.Update()
            ' From here on every failure ends in a rollback, undoing the unlinks and the event
            ' rows already written.
            If iRes <> 0 Then
                SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : " & "La mise à jour de la fiche équipement à remplacer a échouée :" & " " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Call AddLog("frmAssistantEchange_Validation : " & "RollBack effectué", 3)
                Exit Sub
            End If

            Call AddLog("Echange_Validation : Mise à jour de la FE " & FicheEquipementATremplacer.ToString & " effectuée", 5)

            ' The warranty contract follows the card to the internal customer only when the card
            ' is alone on it; when other cards share it, a new contract is created after the
            ' rental contract is rebuilt.
            If ContractIDgarantie_FEremplacee <> -1 AndAlso ListeCSfilsFEremplacee Is Nothing Then
                ' repositionne de CS de garantie de la FE remplacée
                Call AddLog("Echange_Validation : Mise à jour du contrat de garantie " & ContractIDgarantie_FEremplacee.ToString, 4)
                ' The contract is snapshotted before its customer changes.
                oServContr_E.GetByKey(ContractIDgarantie_FEremplacee)
                ' Sauvegarde les informations du contrat
                oClsAnnulEchangeLD.SaveInfoCS(oServContr_E)
                oServContr_E.CustomerCode = frmAssistantEchange_ClientInt

                iRes = oServContr_E.Update()
                If iRes <> 0 Then
                    SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : " & "Mise à jour du contrat de garantie de l'équipement à remplacer impossible :" & " " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Call AddLog("frmAssistantEchange_Validation : " & "RollBack effectué", 3)
                    Exit Sub
                End If

                Call AddLog("Echange_Validation : Mise à jour du contrat " & ContractIDgarantie_FEremplacee.ToString & " effectuée", 5)
            End If

            Call AddLog("Echange_Validation : Mise à jour de la nouvelle FE (" & FicheEquipementdeRemplacement.ToString & ")", 4)
            ' The replacement card is loaded and snapshotted only now, after the replaced card is
            ' saved.
            oFeReplace.GetByKey(FicheEquipementdeRemplacement)

            ' Sauvegarde les informations de la FE
            oClsAnnulEchangeLD.SaveInfoFE(FicheEquipementdeRemplacement, oFeReplace)

            oFeReplace.CustomerCode = ClientLocationRemplacee

            ' A model code read from the replaced card is copied as is; an empty one clears the
            ' field on the replacement card as well.
            If CodeModele <> "" Then
                oFeReplace.UserFields.Fields.Item("U_Marche").Value = CodeModele
            Else
                oFeReplace.UserFields.Fields.Item("U_Marche").SetNullValue()
            End If

            ' Ajout prise en compte Agence FE en remplacement
            oFeReplace.UserFields.Fields.Item("U_IXVINOR_Agence").Value = AgenceFEremplacee
            ' Prepends the card's current site and a carriage return to its site history before
            ' the site is overwritten; doing this after the next line would record the new site
            ' instead.
            oFeReplace.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value = oFeReplace.InstallLocation + vbCr + oFeReplace.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value
            ' Each address property is written back to the same property it was read from on the
            ' replaced card, so the local variable names have no effect on the mapping.
            oFeReplace.InstallLocation = Chantier
            oFeReplace.Street = Rue
            oFeReplace.Block = Code_Postal
            oFeReplace.ZipCode = Ville_Postal
            oFeReplace.City = Cantons_Postal
            oFeReplace.County = Region_Postal
            oFeReplace.CountryCode = Pays_Postal
            oFeReplace.StateCode = Departement_Postal

            ' Ajoute une ligne dans la table événement fiche équipement
            Call AddLog("Echange_Validation : Ajout de l'événement dans IXVINOR_LOCAONE_EVTFE ", 5)
            ' Event row for the replacement card, also tied to the rental contract and attributed
            ' to the former renting customer.
            sSQL = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & FicheEquipementdeRemplacement.ToString & ", "
            sSQL &= "'" & StrClean(ClientLocationRemplacee) & "', "
            sSQL &= "'" & Format(Date.Now, "yyyyMMdd") & "',"
            sSQL &= "'" & Format(Date.Now, "HHmm") & "',"
            sSQL &= "6,"
            sSQL &= "'" & Format(CDate(SBOForms.Item(pFormUID).DataSources.UserDataSources.Item("Date").Value), "yyyyMMdd") & "',"
            sSQL &= "'" & StrClean(SBOForms.Item(pFormUID).DataSources.UserDataSources.Item("Commentair").Value.ToString) & "',"
            sSQL &= "'',"
            sSQL &= "'" & StrClean(oFetoReplace.InternalSerialNum) & "',"
            sSQL &= "'" & StrClean(oFeReplace.InternalSerialNum) & "',"
            sSQL &= "'" & StrClean(SBOcomp.UserName) & "',"
            sSQL &= "'" & StrClean(My.Computer.Name) & "',"
            sSQL &= ContractIDlocation.ToString
            sSQL &= " FROM [@IXVINOR_LOCAONE_EVTFE]"
            oRecordSet.DoQuery(sSQL)

            ' Sauvegarde du dernier événement
            oClsAnnulEchangeLD.AddLastEvtFE()

            Call AddLog("Echange_Validation : " & sSQL, 6)

            iRes = oFeReplace.Update()
            If iRes <> 0 Then
                SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : " & "La mise à jour de la fiche équipement de remplacement a échouée :" & " " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Exit Sub
            End If

            Call AddLog("Echange_Validation : Mise à jour de la FE " & FicheEquipementdeRemplacement.ToString & " effectuée", 5)

            ' Mirror of the step above: the replacement card's warranty contract moves to the
            ' former renting customer only when the card is alone on it.
            If ContractIDgarantie_FEremplacante <> -1 AndAlso ListeCSfilsFEremplacante Is Nothing Then
                ' repositionne le contrat de garantie sur la fiche de remplacement
                Call AddLog("Echange_Validation : Mise à jour du contrat de garantie " & ContractIDgarantie_FEremplacante.ToString, 4)
                oServContr_G.GetByKey(ContractIDgarantie_FEremplacante)
                'Sauvegarde les données du contrat Annulation 
                oClsAnnulEchangeLD.SaveInfoCS(oServContr_G)
                oServContr_G.CustomerCode = ClientLocationRemplacee

                iRes = oServContr_G.Update()
                If iRes <> 0 Then
                    SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : " & "Mise à jour du contrat de garantie de l'équipement de remplacement impossible :" & " " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Exit Sub
                End If

                Call AddLog("Echange_Validation : Mise à jour du contrat " & ContractIDgarantie_FEremplacante.ToString & " effectuée", 5)
            End If

            ' Met à jour le contrat de location
            Call AddLog("Echange_Validation : Rétablissement du contrat de location", 4)
            ' Rebuilds the rental contract as a serial-number contract: first the cards that
            ' stayed on it, then the replacement card.
            oServContr.GetByKey(ContractIDlocation)
            oServContr.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber

            ' Ajoute les autres FE du contrat de location
            For Each s As String In ListeFEfilsCSlocation
                ' A line is added only when the current line already has an item, so an empty
                ' current line is filled instead of left blank. Example: with two remaining cards
                ' and an empty current line, the first card fills it, the second adds a line and
                ' the replacement card adds a third.
                If oServContr.Lines.ItemCode <> "" Then oServContr.Lines.Add()

                ' A card id with no OINS row is skipped, leaving the current line for the next
                ' card.
                oRecordSet.DoQuery("select * from OINS where insId=" & s)
                If Not oRecordSet.EoF Then
                    oServContr.Lines.ItemCode = oRecordSet.Fields.Item("itemCode").Value
                    oServContr.Lines.InternalSerialNum = oRecordSet.Fields.Item("InternalSN").Value
                End If

            Next

            If oServContr.Lines.ItemCode <> "" Then oServContr.Lines.Add()
            oServContr.Lines.ItemCode = oFeReplace.ItemCode
            oServContr.Lines.InternalSerialNum = oFeReplace.InternalSerialNum

            Call AddLog("frmAssistantEchange_Validation : Traitement du contrat " & ContractIDlocation.ToString & " : Ajout de l'enregistrement dans la table évènement", 5)

            ' Contract event row, numbered like the card events but from its own table and with
            ' the same texts; built now and run only after the contract update succeeds.
            sSQL = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & ContractIDlocation.ToString & ", "
            sSQL &= "'" & StrClean(StrClean(ClientLocationRemplacee)) & "', "
            sSQL &= "'" & Format(Date.Now, "yyyyMMdd") & "',"
            sSQL &= "'" & Format(Date.Now, "HHmm") & "',"
            sSQL &= "6,"
            sSQL &= "'" & Format(CDate(SBOForms.Item(pFormUID).DataSources.UserDataSources.Item("Date").Value), "yyyyMMdd") & "',"
            sSQL &= "'" & StrClean(SBOForms.Item(pFormUID).DataSources.UserDataSources.Item("Commentair").Value.ToString) & "',"
            sSQL &= "'',"
            sSQL &= "'" & StrClean(oFetoReplace.InternalSerialNum) & "',"
            sSQL &= "'" & StrClean(oFeReplace.InternalSerialNum) & "',"
            sSQL &= "'" & StrClean(SBOcomp.UserName) & "',"
            sSQL &= "'" & StrClean(My.Computer.Name) & "'"
            sSQL &= " FROM [@IXVINOR_LOCAONE_EVTCS]"

            Call AddLog("Gel_Validation : " & sSQL, 6)

            iRes = oServContr.Update()
            If iRes <> 0 Then
                SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : La reconstitution du contrat de location a échoué :" & " " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Exit Sub
            End If

            Call AddLog("Echange_Validation : Mise à jour de " & ContractIDlocation.ToString & " effectuée", 5)

            ' The contract event is inserted only once the rebuilt contract has been saved.
            oRecordSet.DoQuery(sSQL)

            ' Sauvegarde le dernier événement CS
            oClsAnnulEchangeLD.AddLastEvtCS()


            ' Repositionne les CS de garantie
            Call AddLog("Echange_Validation : Relinkage des CS", 4)

            ' Nothing means no warranty contract or one covering only the replaced card; then the
            ' contract is relinked, skipped for -1. Otherwise a new contract is created for the
            ' replaced card alone and the old one is rebuilt with the remaining cards.
            If ListeCSfilsFEremplacee Is Nothing Then
                ' relinke automatiquement
                Call AddLog("Echange_Validation : Relinkage auto du CS " & ContractIDgarantie_FEremplacee.ToString, 5)
                If ContractIDgarantie_FEremplacee <> -1 Then
                    If Not ReLinkServiceContract(CStr(ContractIDgarantie_FEremplacee)) Then
                        SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : " & LastErrorString & " (source=" & LastErrorSource & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Exit Sub
                    End If
                End If
            Else
                ' crée un nouveau CS, le lie et renomme le contrat d'echange
                Call AddLog("Echange_Validation : Création d'un contrat de garantie pour la FE remplacée", 4)
                oServContr_G_N = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
                ' The old contract is loaded as the source for the copy.
                oServContr_E.GetByKey(ContractIDgarantie_FEremplacee)

                ' Header data is copied before the customer and type are set here, so these two
                ' assignments take effect whatever the copy set.
                CopyInfosOfCS(oServContr_E, oServContr_G_N)

                oServContr_G_N.CustomerCode = frmAssistantEchange_ClientInt
                oServContr_G_N.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber

                ' The new contract's single line is filled from the replaced card's OINS row.
                oRecordSet.DoQuery("select * from OINS where InsId=" & FicheEquipementATremplacer.ToString)
                If Not oRecordSet.EoF Then
                    oServContr_G_N.Lines.InternalSerialNum = oRecordSet.Fields.Item("InternalSN").Value
                    oServContr_G_N.Lines.ItemCode = oRecordSet.Fields.Item("ItemCode").Value
                    oServContr_G_N.Lines.ItemName = oRecordSet.Fields.Item("ItemName").Value
                    oServContr_G_N.Lines.ItemGroup = oRecordSet.Fields.Item("ItemGroup").Value
                    oServContr_G_N.Lines.ManufacturerSerialNum = oRecordSet.Fields.Item("manufSN").Value
                End If

                ' After Add, GetNewObjectKey gives the new contract's key; the contract is
                ' reloaded with it to copy dates, and its id is recorded as the replaced card's
                ' new warranty contract.
                If oServContr_G_N.Add() <> 0 Then
                    SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : " & "Création du nouveau contrat de garantie de l'équipement à remplacer impossible :" & " " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Exit Sub
                Else
                    If oServContr_G_N.GetByKey(SBOcomp.GetNewObjectKey) Then
                        oClsAnnulEchangeLD.NouveauContratGarantieFEremplacee = oServContr_G_N.ContractID
                        Call AddLog("frmAssistantEchange_Validation : " & "mise à jour des dates du nouveau contrat de garantie", 4)
                        ' Start, end and termination dates of the header and of the current line
                        ' are copied from the old contract and saved with a second Update.
                        oServContr_G_N.StartDate = oServContr_E.StartDate
                        oServContr_G_N.Lines.StartDate = oServContr_E.Lines.StartDate
                        oServContr_G_N.EndDate = oServContr_E.EndDate
                        oServContr_G_N.Lines.EndDate = oServContr_E.Lines.EndDate
                        oServContr_G_N.TerminationDate = oServContr_E.TerminationDate
                        oServContr_G_N.Lines.TerminationDate = oServContr_E.Lines.TerminationDate

                        If oServContr_G_N.Update() <> 0 Then
                            SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : " & "modification des dates du nouveau contrat de garantie de l'équipement à remplacer impossible :" & " " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            Exit Sub
                        End If
                    Else
                        SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : " & "La création du nouveau contrat de garantie a été effectuée, mais on ne peut pas y accéder", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Exit Sub
                    End If

                    ' Relinke manuellement
                    Call AddLog("Echange_Validation : Relinkage manuel du CS " & ContractIDgarantie_FEremplacee.ToString, 5)
                    ' The old contract is reloaded and its lines refilled with the cards that stay
                    ' on it.
                    oServContr_E.GetByKey(ContractIDgarantie_FEremplacee)
                    oServContr_E.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber

                    ' Ajoute les autres FE du contrat de garantie FE replacée

                    For Each s As String In ListeCSfilsFEremplacee
                        oRecordSet.DoQuery("select * from OINS where Insid=" & s)
                        If Not oRecordSet.EoF Then
                            oServContr_E.Lines.InternalSerialNum = oRecordSet.Fields.Item("InternalSN").Value
                            oServContr_E.Lines.ItemCode = oRecordSet.Fields.Item("ItemCode").Value
                            oServContr_E.Lines.ItemName = oRecordSet.Fields.Item("ItemName").Value
                            oServContr_E.Lines.ItemGroup = oRecordSet.Fields.Item("ItemGroup").Value
                            oServContr_E.Lines.ManufacturerSerialNum = oRecordSet.Fields.Item("manufSN").Value
                            ' A line is added only while fewer lines exist than cards to place, so
                            ' no empty line trails. Example: with one line at the start and three
                            ' cards, lines are added after the first and second card but not after
                            ' the third.
                            If oServContr_E.Lines.Count < ListeCSfilsFEremplacee.Count Then oServContr_E.Lines.Add()
                        End If
                    Next
                    If oServContr_E.Update() <> 0 Then
                        SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : " & "Erreur lors de la modification de l'ancien contrat de garantie de la FE remplacée :" & " " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Exit Sub
                    End If

                    ' The manual rebuild takes the place of the automatic relink for this
                    ' contract, so its key is removed from colBackupLinkServiceContract.
                    colBackupLinkServiceContract.Remove(CStr(ContractIDgarantie_FEremplacee))
                    Call AddLog("frmAssistantEchange_Validation : Relinkage manuel du CS " & ContractIDgarantie_FEremplacee.ToString & " effectué", 3)


                End If
            End If

            ' Same choice for the replacement card's warranty contract: relink when it is alone,
            ' otherwise split into a new contract.
            If ListeCSfilsFEremplacante Is Nothing Then
                ' relinke automatiquement
                Call AddLog("Echange_Validation : Relinkage auto du CS " & ContractIDgarantie_FEremplacante.ToString, 5)
                If ContractIDgarantie_FEremplacante <> -1 Then
                    If Not ReLinkServiceContract(CStr(ContractIDgarantie_FEremplacante)) Then
                        SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : " & LastErrorString & " (source=" & LastErrorSource & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Exit Sub
                    End If
                End If
            Else
                ' crée un nouveau CS, le lie et renomme le contrat d'echange
                Call AddLog("Echange_Validation : Création d'un contrat de garantie pour la FE de remplacement", 4)
                oServContr_G_N = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
                oServContr_G.GetByKey(ContractIDgarantie_FEremplacante)
                ' The new contract is given the former renting customer.
                oServContr_G_N.CustomerCode = ClientLocationRemplacee
                CopyInfosOfCS(oServContr_G, oServContr_G_N)
                oServContr_G_N.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber

                oRecordSet.DoQuery("select * from OINS where InsId=" & FicheEquipementdeRemplacement.ToString)
                If Not oRecordSet.EoF Then
                    oServContr_G_N.Lines.InternalSerialNum = oRecordSet.Fields.Item("InternalSN").Value
                    oServContr_G_N.Lines.ItemCode = oRecordSet.Fields.Item("ItemCode").Value
                    oServContr_G_N.Lines.ItemName = oRecordSet.Fields.Item("ItemName").Value
                    oServContr_G_N.Lines.ItemGroup = oRecordSet.Fields.Item("ItemGroup").Value
                    oServContr_G_N.Lines.ManufacturerSerialNum = oRecordSet.Fields.Item("manufSN").Value
                End If

                If oServContr_G_N.Add() <> 0 Then
                    SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : " & "Création du nouveau contrat de garantie de l'équipement de remplacement impossible :" & " " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Exit Sub
                Else
                    ' The new contract's id is recorded for cancellation, then its dates are
                    ' copied as for the replaced card's contract.
                    If oServContr_G_N.GetByKey(SBOcomp.GetNewObjectKey) Then
                        oClsAnnulEchangeLD.NouveauContratGarantieFEremplacante = oServContr_G_N.ContractID
                        Call AddLog("frmAssistantEchange_Validation : " & "mise à jour des dates du nouveau contrat de garantie", 4)
                        oServContr_G_N.StartDate = oServContr_G.StartDate
                        oServContr_G_N.Lines.StartDate = oServContr_G.Lines.StartDate
                        oServContr_G_N.EndDate = oServContr_G.EndDate
                        oServContr_G_N.Lines.EndDate = oServContr_G.Lines.EndDate
                        oServContr_G_N.TerminationDate = oServContr_G.TerminationDate
                        oServContr_G_N.Lines.TerminationDate = oServContr_G.Lines.TerminationDate

                        If oServContr_G_N.Update() <> 0 Then
                            SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : " & "modification des dates du nouveau contrat de garantie de l'équipement de remplacement impossible :" & " " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            Exit Sub
                        End If
                    Else
                        SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : " & "La création du nouveau contrat de garantie a été effectuée, mais il est impossible d'y accéder", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Exit Sub
                    End If

                    ' Relinke manuellement
                    Call AddLog("Echange_Validation : Relinkage manuel du CS " & ContractIDgarantie_FEremplacante.ToString, 5)
                    oServContr_G.GetByKey(ContractIDgarantie_FEremplacante)
                    oServContr_G.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber

                    ' Ajoute les autres FE du contrat de garantie FE de remplacement
                    For Each s As String In ListeCSfilsFEremplacante
                        oRecordSet.DoQuery("select * from OINS where Insid=" & s)
                        If Not oRecordSet.EoF Then
                            oServContr_G.Lines.InternalSerialNum = oRecordSet.Fields.Item("InternalSN").Value
                            oServContr_G.Lines.ItemCode = oRecordSet.Fields.Item("ItemCode").Value
                            oServContr_G.Lines.ItemName = oRecordSet.Fields.Item("ItemName").Value
                            oServContr_G.Lines.ItemGroup = oRecordSet.Fields.Item("ItemGroup").Value
                            oServContr_G.Lines.ManufacturerSerialNum = oRecordSet.Fields.Item("manufSN").Value
                            ' Same line-count rule as for the replaced card's old contract.
                            If oServContr_G.Lines.Count < ListeCSfilsFEremplacante.Count Then oServContr_G.Lines.Add()
                        End If
                    Next
                    If oServContr_G.Update() <> 0 Then
                        SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : " & "Erreur lors de la modification de l'ancien contrat de garantie de la FE de remplacement :" & " " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Exit Sub
                    End If

                    colBackupLinkServiceContract.Remove(CStr(ContractIDgarantie_FEremplacante))
                    Call AddLog("frmAssistantEchange_Validation : Relinkage manuel du CS " & ContractIDgarantie_FEremplacante.ToString & " effectué", 3)

                End If
            End If

            ' The cancellation record is saved inside the transaction; its operation number is
            ' kept in frmAssistantEchange_NumOp and used for the activity update before commit.
            frmAssistantEchange_NumOp = oClsAnnulEchangeLD.Save()
            ' Mise à jour de l'activité associée
            UpdateActivity(pFormUID, frmAssistantEchange_NumOp)

            'Commit
            Call AddLog("Echange_Validation : Commit", 5)
            ' Commit: everything below runs outside the transaction, so later failures no longer
            ' undo the exchange.
            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

            ' Correspondance Devis -> contrat de location
            UpdateDevisModeleContractID(ContractIDlocation)
            ' Ouvre le devis associé
            Call AddLog("Echange_Validation : Ouverture du devis du contrat " & ContractIDlocation.ToString & " : récupération du numéro du devis", 5)
            ' Quote number linked to the rental contract; an empty result means there is no quote
            ' to open.
            Dim NumDevis As String = GetSelect("SELECT U_NUMDEVIS FROM [@IXVINOR_CONTRATSERVICE] WHERE Code='" & ContractIDlocation.ToString.Trim & "'")

            If NumDevis <> "" Then
                Call AddLog("Echange_Validation : Ouverture du devis " & NumDevis & " du contrat " & ContractIDlocation.ToString & " : message à l'utilisateur", 5)
                SBOapp.MessageBox("Le devis " & NumDevis & " associé au contrat de location " & ContractIDlocation.ToString & " va maintenant être affiché pour que vous puissiez le modifier.")
                Call AddLog("Echange_Validation : Ouverture du devis " & NumDevis & " du contrat " & ContractIDlocation.ToString & " : ouverture du devis", 4)
                ' The opened quote form is kept so the amendment step can work on it.
                ListeOfFrmDevisToUpdate.Add(frmDevis.OpenDevisUpdate(NumDevis, "Devis à modifier"))
            Else
                Call AddLog("Echange_Validation : Ouverture du devis du contrat " & ContractIDlocation.ToString & " : aucun devis associé", 5)
            End If

            Call AddLog("Echange_Validation : Proposition d'édition d'avenant", 5)
            ' Amendment generation is optional and asked after commit; Oui returns 1.
            If SBOapp.MessageBox("Voulez-vous générer le document ""Avenant d'Echange""?", 1, "Oui", "Non") = 1 Then
                Call AddLog("Echange_Validation : édition de l'avenant", 4)

                ' Déclenche l'édition de l'avenant
                frmSelectionModeleContrat.ResetParam()
                frmSelectionModeleContrat.ListeOfFrmDevisToUpdate = ListeOfFrmDevisToUpdate
                ' The customer code comes from column 5 of the replaced card's grid row, and the
                ' two card ids from column 0 of each grid.
                frmSelectionModeleContrat.CardCode = oGrid1.DataTable.GetValue(5, oGrid1.GetDataTableRowIndex(oGrid1.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))
                frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                frmSelectionModeleContrat.PrefixDoc = "Av_Ech"
                frmSelectionModeleContrat.Operation = oClsAnnulEchangeLD.NumOperation
                frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                ' The array is created with upper bound 2, giving three slots; the replaced and
                ' replacement card ids fill slots 0 and 1.
                frmSelectionModeleContrat.insID = New Integer(2) {}
                frmSelectionModeleContrat.insID(0) = oGrid1.DataTable.GetValue(0, oGrid1.GetDataTableRowIndex(oGrid1.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))
                frmSelectionModeleContrat.insID(1) = oGrid2.DataTable.GetValue(0, oGrid2.GetDataTableRowIndex(oGrid2.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))
                frmSelectionModeleContrat.ContractID = 0

                Call frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
            End If

            ' Link backups for the rental contract and both cards are dropped only after a
            ' successful commit.
            colBackupLinkServiceContract.Remove(CStr(ContractIDlocation))
            colBackupLinkCustomerEquipmentCard.Remove(CStr(FicheEquipementATremplacer))
            colBackupLinkCustomerEquipmentCard.Remove(CStr(FicheEquipementdeRemplacement))

            ' Correction compteur Annulation LD
            Call AddLog("Echange_Validation : Corrige le prochain numéro de contrat de service", 4)
            ' The counter correction runs last; its failure is reported but the exchange stays
            ' committed.
            If CorrectServiceContractNextKey() = False Then
                SetStatusBarMessage("LocaOne : " & LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                SBOApp.MessageBox("L'échange a été effectué, mais la correction des appels de service a échouée. Merci de contacter votre support.")
            Else
                SetStatusBarMessage("LocaOne : Echange effectué.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                SBOApp.MessageBox("Echange effectué.")
            End If

            Call AddLog("Echange_Validation : Fermeture de l'assistant", 4)
            oForm.Close()

        Catch ex As Exception
            ' Rollback happens only if the exception struck while the transaction was open;
            ' exceptions after the commit leave the exchange in place.
            If InTransaction Then
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If

            Call AddLog("frmAssistantEchange_Validation : " & "RollBack effectué", 3)
            SetStatusBarMessage("LocaOne : frmAssistantEchange_Validation : " & ex.Message & " (StackTrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try

    End Sub

    ''' <summary>
    ''' Builds an exchange amendment in Word: reads the customer code from item 2 and the contract
    ''' id from item 10, opens the template read-only in a visible Word instance, and merges one row
    ''' of company, customer, billing address and contract data into it.
    ''' </summary>
    Public Sub frmAssistantEchange_Build_Avenant(ByVal pFormUID As String)

        Dim oEdit1 As SAPbouiCOM.EditText
        Dim oEdit2 As SAPbouiCOM.EditText
        Dim oRecordSet As SAPbobsCOM.Recordset
        Dim oWOrdLib As New BelmeZo.BelmeZo
        Dim oWordApp As Word.Application
        Dim WordDoc As Word.Document

        Try
            oEdit1 = SBOforms.Item(pFormUID).Items.Item("2").Specific
            oEdit2 = SBOforms.Item(pFormUID).Items.Item("10").Specific

            StatusBarSetText("Chargement de MS Word...", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_None)

            ' Word is started visible and is not closed here, so the user keeps the merged
            ' document open.
            oWordApp = New Word.Application
            oWordApp.Visible = True

            ' The template path is AppPath followed by ModeleAvenant.doc, and the third Open
            ' argument opens it read-only, so the merged result has to be saved under another
            ' name.
            StatusBarSetText("Chargement du modèle de document...", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_None)

            ' Ouvre le modèle Word
            WordDoc = oWordApp.Documents.Open(AppPath & "ModeleAvenant.doc", , True)

            StatusBarSetText("Fusion du document...", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_None)

            ' Fusion des données client et contrat 
            oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Cross join of the company tables with the customer, its billing addresses (adrestype
            ' 'B') and the contract; the contract id text goes through CInt, so a non-numeric
            ' value throws and is reported by the Catch. Only the first row is merged.
            oRecordSet.DoQuery("select * from oadm, adm1, ocrd, crd1, octr where ocrd.cardcode='" & StrClean(oEdit1.Value.ToString) & "' and crd1.cardcode=ocrd.cardcode and adrestype='B' and ContractID=" & CInt(oEdit2.Value.ToString).ToString)
            ' With no matching row the template stays open without any merge.
            If Not oRecordSet.EoF Then
                ' FusionWord fusionne un DataSet : la ligne lue y est recopiée dans une table nommée
                ' "Table" comme la remplirait un DataAdapter (pour un nom de champ répété, le premier).
                Dim oDS As New DataSet
                oDS.Tables.Add("Table").Rows.Add()
                ' Columns are typed Object so values of any field type are stored without
                ' conversion.
                For i As Integer = 0 To oRecordSet.Fields.Count - 1
                    If Not oDS.Tables(0).Columns.Contains(oRecordSet.Fields.Item(i).Name) Then
                        oDS.Tables(0).Columns.Add(oRecordSet.Fields.Item(i).Name, GetType(Object))
                        oDS.Tables(0).Rows(0)(oRecordSet.Fields.Item(i).Name) = oRecordSet.Fields.Item(i).Value
                    End If
                Next
                BelmeZo.BelmeZo.FusionWord(WordDoc, oDS)
            End If
        Catch ex As Exception
            StatusBarSetText("Loca-One : ContratDeService_Avenant_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_None)
        End Try

    End Sub

End Module
