' Runs a two-pane buyback wizard form in SAP Business One. Pane 1 lists equipment cards in
' gSelection, pane 2 lists documents in gSelDoc, and Next on the last pane confirms and performs
' the buyback. frmAssistantRachat_ItemEvent routes presses and double-clicks to the selection,
' navigation and filter handlers. The form's PaneLevel is the shared state that tells bSuivant
' whether to advance or to finish. The gSelection selection gates the Next button and fills tInfos
' through Renseigne_tInfos. frmAssistantRachat_Validation then works between StartTransaction and
' EndTransaction, marking the card, inserting an event row and correcting the service contract
' key, and it rolls back at the first failure.
Imports ObsaTix.Objets
Imports LorriNo
Imports LorriNo.SBOTools
Imports SAPbobsCOM
Imports SAPbouiCOM

Module frmAssistantRachat

    Public IXVINOR_FAssMES_Count As Integer

    ''' <summary>
    ''' Number of wizard panes. When PaneLevel reaches this value, bSuivant stops advancing and runs
    ''' the confirmation and validation instead.
    ''' </summary>
    Private Const frmAssistantRachat_NbEcran As Integer = 2
    Private frmAssistantRachat_NumeroFicheEquipementSource As String = ""

    Public frmAssistantRachat_NumDoc As String
    Public frmAssistantRachat_CardCode As String
    Public frmAssistantRachat_TypeDocSource As String
    Public frmAssistantRachat_CurSqlDocuments As String

    ''' <summary>
    ''' Lists equipment cards whose U_STATUT_FIN is 1 and whose internal serial can be traced to a
    ''' purchase side. That means a serial transaction with base type 18 or 20, or a goods receipt
    ''' PO line (PDN1) or A/P invoice line (PCH1) carrying the same serial in a user field. DISTINCT
    ''' removes the duplicate rows that these one-to-many joins can produce. The handlers read the
    ''' grid by column position: 0 is the card ID, 3 is the internal serial and 6 is the customer
    ''' code, so the column order must be kept.
    ''' </summary>
    Public frmAssistantRachat_ReqSql As String = "select distinct OINS.insID as 'FE', OINS.itemCode as 'Code Article', OINS.itemName as 'Description article', internalSN as 'Numero de série', manufSN as 'Num. série fabric.',instLction as 'Lieu d''installation', customer as 'Code Client', custmrName as 'Intitulé Client', GroupName as 'Groupe du client'  FROM OINS LEFT JOIN OCRD ON CardCode=customer LEFT JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode  left join OSRI ON OSRI.intrSerial=OINS.internalSN left join SRI1 ON OSRI.SysSerial=SRI1.SysSerial and OSRI.itemCode=SRI1.ItemCode left join PDN1 on  PDN1.U_IXVINOR_Serial=OINS.internalSN left join PCH1 on  PCH1.U_IXVINOR_Serial=OINS.internalSN where OINS.U_STATUT_FIN=1  and ( SRI1.BaseType in (18,20)or PDN1.docentry is not null or PCh1.docentry is not null) "

    ''' <summary>
    ''' Dispatches the wizard's item events. Pressing a button or grid goes to its own handler, and
    ''' a double-click on either grid acts like Next. The filter button calls the filter with no
    ''' column, while a header click passes a column ID (see gSelection_ItemPressed).
    ''' </summary>
    Public Sub frmAssistantRachat_ItemEvent(pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)

        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "gSelection"
                        frmAssistantRachat_gSelection_ItemPressed(pFormUID, pEvent)
                    Case "gSelDoc"
                        frmAssistantRachat_gSelDoc_ItemPressed(pFormUID, pEvent)
                    Case "bSuivant"
                        frmAssistantRachat_bSuivant_Click(pFormUID)
                    Case "bPrecedent"
                        frmAssistantRachat_bPrecedent_Click(pFormUID)
                    Case "bfiltrer"
                        frmAssistantRachat_bFiltre_Click(pFormUID, Nothing)
                End Select
            ' Double-click only calls Next when the button is already enabled, so it cannot skip
            ' the selection check that enables bSuivant.
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                If pEvent.ItemUID = "gSelection" Then
                    If CType(SBOforms.Item(pFormUID).Items.Item("bSuivant"), SAPbouiCOM.Item).Enabled = True Then frmAssistantRachat_bSuivant_Click(pFormUID)
                End If
                If pEvent.ItemUID = "gSelDoc" Then
                    If CType(SBOforms.Item(pFormUID).Items.Item("bSuivant"), SAPbouiCOM.Item).Enabled = True Then frmAssistantRachat_bSuivant_Click(pFormUID)
                End If

            ' Window settings are saved on close so the form reopens with the same layout.
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                SBOTools.FormSaveSettings("LocaOne", pFormUID, True, False)
        End Select

    End Sub

    ''' <summary>
    ''' Handles link arrows in gSelDoc. Column 1 holds the document type and column 2 the document
    ''' number. Only rows of type "BL" are handled here; any other type keeps the default link
    ''' behaviour.
    ''' </summary>
    Public Sub frmAssistantRachat_LoadDocumentPage(pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Dim _Type_Doc As String
        Dim _FacturePageForm As SAPbouiCOM.Form
        Dim _Point As Integer = 0

        'Si clic sur un lien dans la grille
        If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED Then
            'Si pas de cliqué sur un article
            'S'il est donc sur le document on ouvre se document dans un mode recherche
            _Type_Doc = DirectCast(DirectCast(SBOapp.Forms.Item(pFormUID).Items.Item("gSelDoc"), SAPbouiCOM.Item).Specific, SAPbouiCOM.Grid).DataTable.GetValue(1, pEvent.Row).ToString
            If _Type_Doc.Equals("BL") Then
                ' The menu opens a new form, which becomes the active form. The code switches it
                ' to find mode, types the number into item "8" and presses item "1" to run the
                ' search. Setting pBubbleEvent to False stops the default link from also opening.
                SBOapp.Menus.Item("2306").Activate()
                _FacturePageForm = SBOapp.Forms.ActiveForm
                _FacturePageForm.Mode = BoFormMode.fm_FIND_MODE
                _FacturePageForm.Items.Item("8").Click(BoCellClickType.ct_Regular)
                DirectCast(_FacturePageForm.Items.Item("8").Specific, SAPbouiCOM.EditText).Value = DirectCast(DirectCast(SBOapp.Forms.Item(pFormUID).Items.Item("gSelDoc"), SAPbouiCOM.Item).Specific, SAPbouiCOM.Grid).DataTable.GetValue(2, pEvent.Row).ToString
                _FacturePageForm.Items.Item("1").Click(BoCellClickType.ct_Regular)
                pBubbleEvent = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles presses on the equipment grid. A press on a column header (row -1) is sent to the
    ''' filter with that column's ID. A press on a cell selects that row. Presses on the row-header
    ''' column change nothing, but they still refresh the button state and tInfos below.
    ''' </summary>
    Public Sub frmAssistantRachat_gSelection_ItemPressed(pFormUID As String, pEvent As SAPbouiCOM.ItemEvent)
        Dim _Grid As SAPbouiCOM.Grid
        Dim _SelectedRows As SAPbouiCOM.SelectedRows
        Dim _Count As Integer
        Dim _Loop As Integer
        Dim _ClientInt As String

        Try
            _Grid = DirectCast(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)

            'Lecture du client interne pour éviter de le proposer en sélection
            SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").GetByKey("1")
            _ClientInt = SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_ClientInt").Value.ToString

            If Not pEvent.ColUID = "RowsHeader" Then
                If pEvent.Row = -1 Then
                    frmAssistantRachat_bFiltre_Click(pFormUID, pEvent.ColUID)
                Else
                    'Single selection
                    _Grid.Rows.SelectedRows.Clear()
                    If _Grid.Rows.IsSelected(pEvent.Row) Then
                        _Grid.Rows.SelectedRows.Remove(pEvent.Row)
                    Else
                        _Grid.Rows.SelectedRows.Add(pEvent.Row)
                        ' Column 6 is the customer code in frmAssistantRachat_ReqSql. That code is
                        ' passed so the contract conditions for the customer are shown.
                        ShowContratsConditionsSpecifics(CStr(_Grid.DataTable.GetValue(6, pEvent.Row)))
                    End If
                End If
            End If

            _SelectedRows = _Grid.Rows.SelectedRows
            ' Next is enabled only while at least one equipment row is selected. This is the
            ' precondition that Validation relies on when it reads item 0 of the selection.
            If _SelectedRows.Count > 0 Then
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
            Else
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If

            'Remplissage des information de la page d'accueil
            DirectCast(SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific, SAPbouiCOM.EditText).Value = Renseigne_tInfos(pFormUID)
            ' The tInfos box is hidden when the summary for the selected cards is empty, so no
            ' blank box is shown.
            If Not DirectCast(SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific, SAPbouiCOM.EditText).Value = String.Empty Then
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = True
            Else
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = False
            End If

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRachat_gSelection_ItemPressed : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the wizard forward one pane. On the last pane it asks for confirmation instead.
    ''' Example with NbEcran = 2: from pane 1 it goes to pane 2, renames the button to "Terminer",
    ''' loads the documents and disables itself. Pressed again on pane 2, it asks for confirmation.
    ''' </summary>
    Public Sub frmAssistantRachat_bSuivant_Click(pFormUID As String)
        Dim _Point As Integer
        Dim _Msg As String
        Dim _Grid As SAPbouiCOM.Grid
        Dim _SelectedRows As SAPbouiCOM.SelectedRows

        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True

        'On incrémente jusqu'à arriver à la frmAssistantRachat_Page_NumSerie.PaneLevel
        If SBOforms.Item(pFormUID).PaneLevel < frmAssistantRachat_NbEcran Then
            SBOforms.Item(pFormUID).PaneLevel += 1
            If SBOforms.Item(pFormUID).PaneLevel = frmAssistantRachat_NbEcran Then
                DirectCast(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
                'Chargement Doit être avant le DeSelect, car la Selection déclenche l'Event ItemSelect
                frmAssistantRachat_gSelDoc_LoadDoc(pFormUID)
                'Désactivation du bouton suivant jusqu'à ce qu'une facture soit sélectionnée
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If
        Else
            _Msg = "Confirmez-vous le Rachat du numero de série "

            _Grid = DirectCast(SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)
            _SelectedRows = _Grid.Rows.SelectedRows
            If _SelectedRows.Count > 0 Then
                ' _Point is still 0 here, so the message shows the serial (column 3) of the first
                ' selected row in row order.
                _Msg &= _Grid.DataTable.GetValue(3, _SelectedRows.Item(_Point, BoOrderType.ot_RowOrder)).ToString
            End If

            _Msg &= " ?"

            ' _Point is reused for the MessageBox result. A value of 1 means the first button,
            ' "Oui", and only then does Validation run.
            _Point = SBOapp.MessageBox(_Msg, 1, "Oui", "Non")
            If _Point = 1 Then
                frmAssistantRachat_Validation(pFormUID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves the wizard back one pane and restores the "Suivant" caption. Previous is disabled once
    ''' pane 1 is reached, and also when it is pressed while already on pane 1.
    ''' </summary>
    Public Sub frmAssistantRachat_bPrecedent_Click(pFormUID As String)
        SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True

        'On décrémente jusqu'à arriver à la frmAssistantRachat_Page_NumSerie.PaneLevel
        If SBOforms.Item(pFormUID).PaneLevel > 1 Then
            SBOforms.Item(pFormUID).PaneLevel -= 1
            DirectCast(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Suivant"
            'Désactivation du bouton précedent
            If SBOforms.Item(pFormUID).PaneLevel <= 1 Then
                SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
            End If
        Else
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Runs the buyback for the first selected document row and the first selected equipment row.
    ''' Every failure branch rolls back, logs the rollback and exits, so nothing is committed unless
    ''' all steps succeed. _IdObj collects the card ID, its saved state and the last event row. The
    ''' collected data is persisted by Save just before the commit.
    ''' </summary>
    Public Sub frmAssistantRachat_Validation(pFormUID As String)
        Dim _Point As Integer
        Dim _CountED As Integer
        Dim _ID As String
        Dim _Count As Integer

        ' Script SQL permettant de créer la ligne dans IXVINOR_LOCAONE_EVTFE
        Dim _SQL As String = ""

        Dim _FicheEquipement As CustomerEquipmentCards
        Dim _Recordset As Recordset

        Dim _FormAssistant As SAPbouiCOM.Form
        Dim _Items As SAPbouiCOM.Items
        Dim _Grid_GFD As SAPbouiCOM.Grid
        Dim _Grid_gSelection As SAPbouiCOM.Grid

        Dim _SelectedRowIns As SAPbouiCOM.SelectedRows

        Dim _SelectedNumFE As String = ""
        _Count = 0

        'Instantiation de la classe IdObj en cas d'annulation de l'opération
        Dim _IdObj As New clsAnnulRachat

        Try

            AddLog("Rachat_Validation : Début", 3)

            StartTransaction()
            _Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            _FicheEquipement = SBOcomp.GetBusinessObject(BoObjectTypes.oCustomerEquipmentCards)
            _FormAssistant = SBOforms.Item(pFormUID)
            _Items = _FormAssistant.Items
            _Grid_GFD = DirectCast(_Items.Item("gSelDoc").Specific, SAPbouiCOM.Grid)
            _Grid_gSelection = DirectCast(_Items.Item("gSelection").Specific, SAPbouiCOM.Grid)

            '*********************************************************************************************************************
            '***********************************                  FICHE EQUIPEMENT                   *****************************

            'On remplie la fiche Equipement
            _SelectedRowIns = _Grid_GFD.Rows.SelectedRows
            'if Document selectionner on poursuit sinon pas la possibilité de continuer : déjà normalement fait dans frmassitantrachat im doc du message
            If _SelectedRowIns.Count > 0 Then
                AddLog("Rachat_Validation : Mise à jour de la fiche équipement", 4)

                ' Only the first selected row of each grid is used. In SelectedRows.Item, the 0 is
                ' a position in row order, not a grid row number.
                _Point = _SelectedRowIns.Item(0, BoOrderType.ot_RowOrder)
                _CountED = _Grid_gSelection.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)
                _SelectedNumFE = CStr(_Grid_gSelection.DataTable.GetValue(0, _CountED))

                'Ajout standardisation annulation
                _IdObj.AddElements(_SelectedNumFE, clsAnnulation.enTypeElement.FicheEquipement)

                'On vérifie que Numéro de série/FE est le même en com et en com détaillé
                If _Grid_GFD.DataTable.GetValue(8, _Point).Equals(_Grid_gSelection.DataTable.GetValue(3, _CountED)) = True Then
                    If _FicheEquipement.GetByKey(CInt(_SelectedNumFE)) = True Then
                        'Ajout standardisation annulation
                        _IdObj.IdFE = _SelectedNumFE.ToString

                        'Sauvegarde des informations de la FE
                        _IdObj.SaveInfoFE(CInt(_SelectedNumFE), _FicheEquipement)

                        ' Setting status 4 takes the card out of the U_STATUT_FIN = 1 filter in
                        ' frmAssistantRachat_ReqSql, so a card that has been bought back no longer
                        ' appears in the list. The card's previous state was saved just before
                        ' this line.
                        _FicheEquipement.UserFields.Fields.Item("U_STATUT_FIN").Value = "4"
                        If (_FicheEquipement.Update() <> 0) Then
                            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRachat_Validation : Erreur lors de la mise à jour de la fiche équipement " + _SelectedNumFE.ToString + " : " + SBOcomp.GetLastErrorDescription(), BoMessageTime.bmt_Short, True)
                            EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            AddLog("frmAssistantRachat_Validation : Rollback effectué", 3)
                            Exit Sub
                        End If
                        AddLog("Rachat_Validation : Mise à jour de la fiche équipement effectuée", 5)
                    Else
                        SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRachat_Validation : Erreur lors de la mise à jour de la fiche équipement " + _SelectedNumFE.ToString + " : Fiche Equipement non trouvé", CType(-1, BoMessageTime), True)
                        EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        AddLog("frmAssistantRachat_Validation : Rollback effectué", 3)
                        Exit Sub
                    End If
                Else
                    SBOapp.MessageBox("Attention, les numéros de série de la équipement, et du documents sont différents. Veuillez vérifier votre selection")
                    SBOapp.Forms.Item(pFormUID).Items.Item("bPrecedent").Click(BoCellClickType.ct_Regular)
                    EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    AddLog("frmAssistantRachat_Validation : Rollback effectué", 3)
                    Exit Sub
                End If

                '*********************************************************************************************************************
                '***********************************                 EVENEMENT EQPT                       *****************************

                AddLog("Rachat_Validation : Ajout d'une événement dans IXVINOR_LOCAONE_EVTFE", 4)
                ' Builds the new key as the largest numeric code plus one, so existing codes up to
                ' "41" give "42". An empty table gives NULL, which COALESCE turns into "0". Every
                ' existing code must be numeric or the CAST fails. Nature is 9 and the date and
                ' time use yyyyMMdd and HHmm, so 14:05 is stored as "1405". The labels come from
                ' document columns 3, 1 and 2, and U_Date1 comes from column 5.
                _SQL = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " _
                & "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & CInt(_SelectedNumFE).ToString & ", " _
                & "'" & StrClean(_FicheEquipement.CustomerCode) & "', " _
                & "'" & Format(Date.Now, "yyyyMMdd") & "'," _
                & "'" & Format(Date.Now, "HHmm") & "'," _
                & "9," _
                & "'" & Format(CType(_Grid_GFD.DataTable.GetValue(5, _Point), DateTime), "yyyyMMdd") & "'," _
                & "'" & StrClean(CStr(_Grid_GFD.DataTable.GetValue(3, _Point))) & "'," _
                & "'" & StrClean(CStr(_Grid_GFD.DataTable.GetValue(1, _Point))) & "'," _
                & "'" & StrClean(CStr(_Grid_GFD.DataTable.GetValue(2, _Point))) & "'," _
                & "''," _
                & "'" & StrClean(SBOcomp.UserName) & "'," _
                & "'" & StrClean(My.Computer.Name) & "'" _
                & " FROM [@IXVINOR_LOCAONE_EVTFE]"

                AddLog("Rachat_Validation : " + _SQL, 6)
                _Recordset.DoQuery(_SQL)

                'Ajout standardisation annulation
                _IdObj.AddLastEvtFE()

                '*********************************************************************************************************************
                '***********************************           Correction Service Contract Next Key      *****************************

                AddLog("Rachat_Validation : Correction des appels de service", 4)
                ' On failure, LastErrorString is shown in the status bar and the card update and
                ' event insert are rolled back.
                If CorrectServiceContractNextKey() = False Then
                    SBOTools.SetStatusBarMessage("LocaOne : " + LastErrorString, BoMessageTime.bmt_Short, True)
                    EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    AddLog("frmAssistantRachat_Validation : Rollback effectué", 3)
                    Exit Sub
                End If

                '*********************************************************************************************************************
                '***********************************                   FIN                               *****************************

                'Message de fin
                AddLog("Rachat_Validation : Fermeture de l'assistant", 4)
                ' The form is closed after Save and the commit. Any earlier failure is reported
                ' only in the status bar.
                'Ajout standardisation annulation
                _IdObj.Save()

                EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

                _FormAssistant.Close()

                SBOTools.SetStatusBarMessage("LocaOne : Rachat effectué.", BoMessageTime.bmt_Short, False)
                SBOapp.MessageBox("Rachat effectué.")
            Else
                ' This branch runs when no document is selected. The form stays open with Next
                ' disabled, and the transaction is committed without any change to the card or the
                ' events table.
                AddLog("Rachat_Validation : Validation impossible : Aucun document sélectionner", 3)
                SBOapp.MessageBox("Veuillez sélectionner un document.")
                _Items.Item("bSuivant").Enabled = False

                'Ajout standardisation annulation
                _IdObj.Save()

                EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
            End If

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRachat_Validation : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", BoMessageTime.bmt_Short, True)
            ' An exception may come before StartTransaction has taken effect, so the rollback is
            ' only issued while a transaction is open.
            If InTransaction = True Then EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            AddLog("frmAssistantRachat_Validation : Rollback effectué", 3)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the tInfos text by calling GetInfosFE with the card ID (column 0) of each selected
    ''' equipment row, in row order. The results are separated by CRLF and StrClean is applied to
    ''' the whole text. With no selection the loop adds nothing.
    ''' </summary>
    Function Renseigne_tInfos(pFormUID As String) As String
        Dim _Grid As SAPbouiCOM.Grid
        Dim _SelectedRows As SAPbouiCOM.SelectedRows
        Dim _CountDocSrce As Integer
        Dim _Loop As Integer
        Dim _Infos As String

        _Grid = DirectCast(SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)
        _SelectedRows = _Grid.Rows.SelectedRows
        _CountDocSrce = _SelectedRows.Count

        _Loop = 0
        _Infos = ""


        While _Loop < _CountDocSrce
            If _Infos <> String.Empty Then _Infos &= vbCrLf
            _Infos &= GetInfosFE(CInt(_Grid.DataTable.GetValue(0, _SelectedRows.Item(_Loop, BoOrderType.ot_RowOrder))))
            _Loop += 1
        End While
        Renseigne_tInfos = StrClean(_Infos)
    End Function

End Module
