' Ends a rental service contract through a one-pane wizard. LoadSelect fills the grid with
' eligible contracts. A row click selects a single contract, shows its details and enables
' "bSuivant". "bSuivant" first moves to pane 1 and relabels itself "Terminer"; a second press asks
' for confirmation. Validation then gathers the contract's equipment cards and every contract
' sharing them. Inside one transaction it unlinks the cards, reassigns them to the internal
' customer, terminates those contracts and writes event rows, and it records everything in a
' cancellation object. After the commit it can open and prefill a document form.
Imports Microsoft.VisualBasic
Imports LorriNo
Imports LorriNo.SBOTools

Module frmAssistantFinContrat

    ''' <summary>
    ''' Module-level so the info field found during a row click stays reachable afterwards;
    ''' reassigned on every grid click.
    ''' </summary>
    Public tInfos As SAPbouiCOM.EditText
    Public frmAssistantFinContrat_NumDoc, frmAssistantFinContrat_CardCode, frmAssistantFinContrat_TypeDocSource As String
    ''' <summary>
    ''' Receives the operation number returned by the cancellation object's Save in Validation,
    ''' which is then passed to UpdateActivity.
    ''' </summary>
    Public frmAssistantFinContrat_NumOp As Integer
    Public IXVINOR_FAssFIN_Count As Integer
    Const frmAssistantFinContrat_NbEcran = 1   'indique le Nombre d'écran

    ''' <summary>
    ''' Lists rental service contracts that are active or whose end date is past. The date is
    ''' formatted once, when the module's fields are initialised, so that cutoff does not move on
    ''' later reloads. Column order matters: other methods read column 0 as the contract ID and
    ''' column 1 as the customer code, so reordering the SELECT breaks them.
    ''' </summary>
    Private frmAssistantFinContrat_ReqSql As String = "SELECT ContractID AS 'Contrat', CstmrCode as 'Code Client', CstmrName as 'Nom Client', " & _
                                            "CntctCode as 'Contact', Descriptio as 'Description', StartDate as 'Du', EndDate as 'Au' " & _
                                            "FROM OCTR WHERE SrvcType='R' and OCTR.CntrcType='S' and (Status='A' or EndDate<'" & _
                                            Format(Now(), "yyyyMMdd hh:mm:ss") & "') and " & _
                                            "(U_TypeLoc='C' OR U_TypeLoc='P')"

    '*************************************************************************
    'Type               : Procédure   
    'Nom                : frmAssistantFinContrat_ItemEvent
    'Paramètres         : FormUID, pval, BubbleEvent
    'Créé le            : 04/08/2007
    'Description        : Gère les événements de l'assistant de fin de contrat
    '*************************************************************************
    Public Sub frmAssistantFinContrat_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)

        ' Routes each event to a handler by event type and item UID. pBubbleEvent is never
        ' changed, so SBO's own processing always continues.
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "gSelection"
                        frmAssistantFinContrat_gSelection_ItemPressed(pFormUID, pEvent)
                    Case "bSuivant"
                        frmAssistantFinContrat_bSuivant_Click(pFormUID)
                    Case "bPrecedent"
                        frmAssistantFinContrat_bPrecedent_Click(pFormUID)
                End Select
            ' The filter button is handled on CLICK and passes Nothing as the column, while a
            ' header click on the grid calls the same routine with the clicked column's UID.
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Select Case pEvent.ItemUID
                    Case "bfiltrer"
                        frmAssistantFinContrat_bFiltre_Click(pFormUID, Nothing)
                End Select
            ' Double-clicking a row acts like "Suivant", but only once the row-click handler has
            ' enabled that button, which requires a selected row.
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                If pEvent.ItemUID = "gSelection" _
                AndAlso SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled Then _
                    frmAssistantFinContrat_bSuivant_Click(pFormUID)
        End Select
    End Sub

    '*************************************************************************
    'Type               : Procédure
    'Nom                : frmAssistantFinContrat_LoadSelect
    'Paramètres         : pFormUID
    'Retour             : Néant
    'Créée le           : 13/01/2011
    'Description        : Charge le Grid des contrats
    '*************************************************************************
    Public Sub frmAssistantFinContrat_LoadSelect(ByVal pFormUID As String)

        Try
            ' ExecuteQuery replaces the grid's data table with the result of the module query. The
            ' agency combo filled next is the one Validation requires when internal agencies are
            ' managed.
            CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(frmAssistantFinContrat_ReqSql)
            loadAgence(pFormUID, "cAgenceInt")

        Catch ex As Exception
            ' Errors only reach the status bar, so the grid can be left empty without any other
            ' signal.
            SBOTools.SetStatusBarMessage("LocaOne : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    '*************************************************************************
    'Type               : Procédure   
    'Nom                : frmAssistantFinContrat_gSelection_ItemPressed
    'Créé le            : 06/02/2012
    'Description        : Trapper l'événement clic ligne sur la grile des contrats pour afficher les infos
    '*************************************************************************

    Public Sub frmAssistantFinContrat_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Dim Grid As SAPbouiCOM.Grid
        Dim SelectedRows As SAPbouiCOM.SelectedRows

        Try
            ' A click on the row header column is ignored here. A click on row -1 is a column
            ' header click and goes to the sort/filter routine. Any other row becomes the single
            ' selection.
            Grid = CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)

            ' Si le clic n'est pas sur l'entête des lignes ou sur une colonne autre que la colonne de sélection
            If pEvent.ColUID <> "RowsHeader" Then
                ' Si le clic se porte sur l'entête des colonnes : Tri
                If pEvent.Row = -1 Then
                    frmAssistantFinContrat_bFiltre_Click(pFormUID, pEvent.ColUID)
                Else
                    ' Sélection sur la ligne cliquée
                    Grid.Rows.SelectedRows.Clear()
                    ' Clearing before adding keeps at most one selected row, which later code
                    ' relies on when it reads item 0 of the selection.
                    Grid.Rows.SelectedRows.Add(pEvent.Row)

                    'Affiche le délai de suppression de la condition spécifique
                    ShowContratsConditionsSpecifics(CType(Grid.DataTable.GetValue(1, pEvent.Row), String))
                End If
            End If

            ' Si rien n'est sélectionné, le bouton Suivant est désactivé
            If Grid.Rows.SelectedRows.Count > 0 Then
                ' After a header click the earlier selection can remain, so the button state is
                ' recomputed from the current count rather than from the click kind.
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
            Else
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If

            'Informations sur contrat de bail sélectionné

            Grid = CType(SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)
            SelectedRows = Grid.Rows.SelectedRows
            tInfos = CType(SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific, SAPbouiCOM.EditText)
            If (SelectedRows.Count <> 0) Then

                ' Column 0 is the contract ID, converted to Integer for GetInfosContrat; its text
                ' is placed in tInfos, which is shown only while a row is selected.
                tInfos.Value = GetInfosContrat(CType(Grid.DataTable.GetValue(0, SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)), Integer))
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = True
            Else
                tInfos.Value = String.Empty
                ' Clicks "numserie" first so that tInfos does not hold focus when it is hidden.
                SBOapp.Forms.Item(pFormUID).Items.Item("numserie").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = False
            End If

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantFinContrat_gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    '*************************************************************************
    'Type               : Procédure   
    'Nom                : frmAssistantFinContrat_bSuivant_Click
    'Paramètres         : pFormUID
    'Créé le            : 07/08/2007
    'Description        : Click sur suivant
    '*************************************************************************
    Public Sub frmAssistantFinContrat_bSuivant_Click(ByVal pFormUID As String)
        Dim Resp As Integer
        Dim Question As String
        Dim Grid As SAPbouiCOM.Grid
        Dim SelectedRows As SAPbouiCOM.SelectedRows
        ' Any press of "bSuivant" makes "Précédent" available.
        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True
        ' Worked trace: a form at pane 0 goes to pane 1 on the first press, and the caption
        ' becomes "Terminer". At pane 1 or above, the press asks for confirmation instead of
        ' moving further.
        If SBOforms.Item(pFormUID).PaneLevel < 1 Then
            SBOforms.Item(pFormUID).PaneLevel += 1
            If SBOforms.Item(pFormUID).PaneLevel = 1 Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If
        Else
            Question = "Confirmez-vous la fin du contrat "
            Grid = CType(SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)
            SelectedRows = Grid.Rows.SelectedRows
            ' The question names the contract number from column 0 of the first selected row, for
            ' example "Confirmez-vous la fin du contrat n°125 ?".
            Question &= "n°" & CType(Grid.DataTable.GetValue(0, SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)), Object).ToString & " ?"

            ' MessageBox returns the 1-based index of the pressed button, so 1 means "Oui"; any
            ' other answer leaves the form untouched.
            Resp = SBOapp.MessageBox(Question, 1, "Oui", "Non")
            If Resp = 1 Then
                frmAssistantFinContrat_Validation(pFormUID)
            End If
        End If
    End Sub

    '*************************************************************************
    'Type               : Procédure   
    'Nom                : frmAssistantFinContrat_bPrecedent_Click
    'Paramètres         : pFormUID
    'Créé le            : 07/08/2007
    'Description        : Clic sur Précédent
    '*************************************************************************
    Public Sub frmAssistantFinContrat_bPrecedent_Click(ByVal pFormUID As String)
        ' Trace: at pane 2 the form goes back to pane 1, the caption returns to "Suivant" and
        ' "Précédent" is disabled. At pane 1 or below only "Précédent" is disabled, and the
        ' caption stays as it was.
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

    '********************************************************************
    'Type		            :   Sub
    'Nom                    :   FinContrat_Validation
    'Créé le                :   06/02/2012
    'Modifié le             :   11/06/2013
    '********************************************************************
    Public Sub frmAssistantFinContrat_Validation(ByVal pFormUID As String)
        Dim EventInsertSQL As String = ""

        Dim EcrLibFE As String = ""
        Dim ClientInt As String
        '
        Dim Col_FE, ColBckUp_FE, Col_CS As New Collection
        Dim q_CS As SAPbobsCOM.ServiceContracts
        Dim p_FE As SAPbobsCOM.CustomerEquipmentCards
        Dim RecSet, RecSetTemp As SAPbobsCOM.Recordset
        Dim err As Integer
        Dim insID As Integer
        Dim MsgErr As String = ""
        Dim CS As Integer
        Dim AnnulFinContrat As New clsAnnulFinContratCD
        Dim ColFEs As New Collection
        Dim IdContrat As String
        Dim EcrHorsLoc_IdFe As String = ""
        Dim SelectedRows As SAPbouiCOM.SelectedRows
        '
        LorriNo.SBOTools.AddLog("FinContrat_Validation : Début ", 5)

        Try

            '002
            '/Début modif 03/02/2012
            'Pour modification code CS et traçaraibilité clients

            ' Contexte
            Dim SBOform As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
            Dim SBOitems As SAPbouiCOM.Items = SBOform.Items
            Dim Grid As SAPbouiCOM.Grid = CType(SBOitems.Item("gSelection").Specific, SAPbouiCOM.Grid)

            'Ajout du 02/02/2011
            If LorriNo.SBOTools.GetValEditText(pFormUID, "Date") = "" Then
                LorriNo.SBOTools.AddLog("FinContrat_Validation : Date non valide ", 3)
                SBOapp.MessageBox("Veuillez renseigner la date de fin de contrat", 1, "Ok")
                Exit Sub
            End If

            ' Controle que l'agence interne est créée (client de type institutionnel créé 
            If (LocaOne.GestionAgencesInternes) Then
                ' The agency is only mandatory when GestionAgencesInternes is set. Otherwise an
                ' empty combo is accepted, and the card's agency field is then left unchanged.
                If CType(SBOitems.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then
                    LorriNo.SBOTools.AddLog("FinContrat_Validation : Agence interne non valide", 3)
                    SBOapp.MessageBox("Veuillez renseigner une agence interne", 1, "Ok")
                    Exit Sub
                End If
            End If

            ' Two recordsets are used: RecSet for the read queries and RecSetTemp for the event
            ' INSERTs, so an insert never disturbs a read loop.
            RecSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            RecSetTemp = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            p_FE = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            q_CS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

            ' Lecture des paramètres
            CType(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params"), SAPbobsCOM.UserTable).GetByKey(1)
            ' Parameters come from the row with key 1 of IXVINOR_LocaOne_Params. U_ClientInt is
            ' the customer code the cards are handed back to.
            ClientInt = Trim(CType(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params"), SAPbobsCOM.UserTable).UserFields.Fields.Item("U_ClientInt").Value.ToString)
            LorriNo.SBOTools.AddLog("FinContrat_Validation : ClientInt=" & ClientInt, 4)

            '003
            IdContrat = CType(Grid.DataTable.GetValue(0, Grid.GetDataTableRowIndex(Grid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))), String)
            ' IdContrat was read from column 0 through GetDataTableRowIndex, so the selected grid
            ' row maps to the right data table row even after sorting. It is stored as the
            ' contract the cancellation record belongs to.
            AnnulFinContrat.ContractID = IdContrat.ToString()
            '
            If checkServicesCallsOnCS(IdContrat) = True Then
                ' A contract with service calls is refused before the transaction starts.
                LorriNo.SBOTools.AddLog("FinContrat_Validation  : Validation impossible, un appel de service existe sur ce contrat", 3)
                SBOapp.MessageBox("Validation impossible, un appel de service existe sur ce contrat", 1, "Ok")
                Exit Sub
            End If

            ' From here on, every failure path ends the transaction with a rollback before
            ' leaving.
            LorriNo.SBOTools.StartTransaction()

            '------------------------
            ' On récupère la liste des fiches matérielles à délier
            ' On récupère aussi au passage la liste des CS situés sur l'agence interne
            '------------------------
            RecSet.DoQuery("SELECT insID FROM CTR1 WHERE ContractID=" & IdContrat)
            ' Pour chacun des équipements du contrat
            While RecSet.EoF = False
                ' Ajout de l'ID de la FE à Col_FE. Elle sera traitée en fin de commande.
                Col_FE.Add(RecSet.Fields.Item("insID").Value)
                ' Enregistrement suivant
                RecSet.MoveNext()
            End While
            '
            '2) Récupération des CS des FE associées au contrat (des clients internes y compris)
            RecSet.DoQuery("SELECT DISTINCT ContractID FROM CTR1 WHERE insID IN (SELECT insID FROM CTR1 WHERE ContractID=" & IdContrat & ")")
            ' Pour chacun des CS trouvés
            While RecSet.EoF = False
                ' Ajout du CS à Col_CS. Il sera traité en fin de commande.
                Col_CS.Add(RecSet.Fields.Item("ContractID").Value)
                ' Enregistrement suivant
                RecSet.MoveNext()
            End While

            '003 start
            AnnulFinContrat.AddElements(IdContrat, clsAnnulation.enTypeElement.ContratDeService)
            ' Worked example for the two loops above: contract 10 holds cards 5 and 6, and card 6
            ' is also on contract 12. That gives Col_FE {5, 6} and Col_CS {10, 12}. This query
            ' returns the pairs (10,5), (10,6) and (12,6), and each pair is passed to the
            ' cancellation object, so a contract or card may be added more than once.
            RecSet.DoQuery("select ContractID, InsID from CTR1 where INSID in(select Insid from CTR1 where ContractID=" & IdContrat & ")")
            While RecSet.EoF = False
                AnnulFinContrat.AddElements(RecSet.Fields.Item(0).Value.ToString(), clsAnnulation.enTypeElement.ContratDeService)
                AnnulFinContrat.AddElements(RecSet.Fields.Item(1).Value.ToString(), clsAnnulation.enTypeElement.FicheEquipement)
                RecSet.MoveNext()
            End While
            '
            ObsaTix.Objets.CopyCol(Col_FE, ColFEs)
            ' The cancellation object gets its own collection filled from Col_FE by CopyCol;
            ' Col_FE itself is still walked by the two loops below.
            AnnulFinContrat.ColFEs = ColFEs
            '003 end

            LorriNo.SBOTools.AddLog("FinContrat_Validation : Délinkage des FE", 4)
            ' Pour chacune des FE trouvées (potentiellement de 0 à n)
            For Each insID In Col_FE
                ' UnLink de la FE
                If (LorriNo.SBOTools.UnLinkCustomerEquipmentCard(insID) = False) Then
                    ' The first card that cannot be unlinked rolls the transaction back and stops,
                    ' and no card is reassigned. Reassignment only starts once every card has been
                    ' unlinked.
                    SBOTools.SetStatusBarMessage("LocaOne : " & "frmAssistantFinContrat_Validation : Erreur lors du UnLink de la FE " & insID.ToString & " : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    SBOTools.AddLog("frmAssistantFinContrat_Validation : RollBack effectué", 3)
                    Exit Sub
                Else
                    ColBckUp_FE.Add(insID)
                End If
            Next

            ' Traitement des FE (on les réaffecte sur le client interne)
            LorriNo.SBOTools.AddLog("FinContrat_Validation : Traitement des FE (réaffectation au client interne)", 4)
            ' Second pass over the same cards: the single p_FE object is reloaded by key for each
            ' card.
            For Each insID In Col_FE
                SBOTools.AddLog("FinContrat_Validation : Traitement de la FE " & insID.ToString, 5)
                p_FE.GetByKey(insID)

                '003start
                AnnulFinContrat.SaveInfoFE(insID, p_FE)
                ' SaveInfoFE above receives the card before any change, so whatever it reads is
                ' still the previous customer and agency.
                p_FE.CustomerCode = ClientInt

                'Ajout du 02/02/2011
                If CType(SBOitems.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected IsNot Nothing Then
                    ' Only a selected agency is written; an empty combo keeps the card's current
                    ' value.
                    p_FE.UserFields.Fields.Item("U_IXVINOR_AgenceInt").Value = CType(SBOitems.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected.Value
                End If

                ' Both strings gain one "µ"-terminated entry per card, in loop order, and are
                ' later split to build document lines. Example: cards "Grue"/A1 and "Nacelle"/B2
                ' give "Grue n°A1µNacelle n°B2µ" and "A1µB2µ".
                EcrLibFE &= p_FE.ItemDescription & " n°" & p_FE.InternalSerialNum & "µ"
                EcrHorsLoc_IdFe &= p_FE.InternalSerialNum & "µ"

                ' Update returns 0 on success; on any other code GetLastError supplies the text,
                ' and the whole operation is rolled back.
                err = p_FE.Update()
                If err <> 0 Then
                    SBOcomp.GetLastError(err, MsgErr)
                    SBOTools.SetStatusBarMessage("LocaOne : " & "Impossible de réaffecter un equipement au client interne ! Err#" & err.ToString & ":" & MsgErr, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    SBOTools.AddLog("frmAssistantFinContrat_Validation : RollBack effectué", 3)
                    Exit Sub
                Else
                    ' After a successful update, the entry keyed by the card ID's text is removed
                    ' from the shared backup collection in SBOTools.
                    LorriNo.SBOTools.colBackupLinkCustomerEquipmentCard.Remove(insID.ToString())
                End If

                ' Inscription de l'événement
                LorriNo.SBOTools.AddLog("FinContrat_Validation : Ajout d'une ligne dans les évenements", 5)
                ' Code and name both take max(code)+1 over the existing rows. The aggregate still
                ' returns one row on an empty table, and coalesce then gives '0'. Example: if the
                ' highest existing code is 41, the new row gets 42.
                EventInsertSQL = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractId) " & _
                                "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & insID.ToString & ", "
                EventInsertSQL &= "'" & ObsaTix.Objets.StrClean(p_FE.CustomerCode) & "', "
                EventInsertSQL &= "'" & Format(DateTime.Now, "yyyyMMdd") & "',"
                EventInsertSQL &= "'" & Format(DateTime.Now, "HHmm") & "',"
                ' Nature 7 is written for both the card events and the contract events of this
                ' operation.
                EventInsertSQL &= "7,"
                ' U_Date and U_Heure hold the clock at insert time, while U_Date1 holds the end
                ' date typed on the form. Libelle1 takes the form comment, and the other labels
                ' stay empty.
                EventInsertSQL &= "'" & Format(CType(CType(CType(SBOform, SAPbouiCOM.Form).DataSources.UserDataSources.Item("Date").Value, String), Date), "yyyyMMdd") & "',"
                EventInsertSQL &= "'" & ObsaTix.Objets.StrClean(CType(CType(CType(SBOform, SAPbouiCOM.Form).DataSources.UserDataSources.Item("Commentair").Value, String), String)) & "',"
                EventInsertSQL &= "'',"
                EventInsertSQL &= "'',"
                EventInsertSQL &= "'',"
                ' The company user and machine name are passed through StrClean before being
                ' quoted into the SQL text.
                EventInsertSQL &= "'" & ObsaTix.Objets.StrClean(CType(SBOcomp.UserName, String)) & "',"
                EventInsertSQL &= "'" & ObsaTix.Objets.StrClean(My.Computer.Name) & "',"
                ' The chosen contract ID is appended unquoted as a number, even when the card also
                ' belonged to other contracts.
                EventInsertSQL &= IdContrat.ToString
                EventInsertSQL &= " FROM [@IXVINOR_LOCAONE_EVTFE]"
                LorriNo.SBOTools.AddLog("FinContrat_Validation : " & EventInsertSQL, 6)
                RecSetTemp.DoQuery(EventInsertSQL)

                ' Called right after each insert, so the cancellation object follows the card
                ' events in the same order and within the same transaction.
                AnnulFinContrat.AddLastEvtFE()
            Next
            '
            'Traitement des CS (Status Terminé)
            LorriNo.SBOTools.AddLog("FinContrat_Validation : Traitement des CS (Status Terminé)", 4)
            For Each CS In Col_CS
                SBOTools.AddLog("FinContrat_Validation : Traitement du CS " & CS.ToString, 5)
                ' A contract that cannot be loaded by key is skipped without error or rollback.
                If q_CS.GetByKey(CS) Then
                    '003start

                    '
                    AnnulFinContrat.SaveInfoCS(q_CS)
                    ' These two properties are overwritten on each loaded contract, so after the
                    ' loop they hold the customer and former end date of the last one.
                    AnnulFinContrat.Client = q_CS.CustomerCode
                    AnnulFinContrat.DateDeFin = q_CS.EndDate
                    '
                    q_CS.EndDate = LorriNo.SBOTools.DStr2Date(LorriNo.SBOTools.GetValEditText(pFormUID, "Date"))
                    q_CS.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = LorriNo.SBOTools.DStr2Date(LorriNo.SBOTools.GetValEditText(pFormUID, "Date"))
                    q_CS.TerminationDate = LorriNo.SBOTools.DStr2Date(LorriNo.SBOTools.GetValEditText(pFormUID, "Date"))
                    q_CS.Status = SAPbobsCOM.BoSvcContractStatus.scs_Terminated

                    '07/07/2014 Controle si la date de fin d'échéance antérieure, elle est mise à jour
                    For i As Integer = 0 To q_CS.Lines.Count - 1
                        ' Every line receives the header's end and termination dates
                        ' unconditionally, whatever its own dates were.
                        q_CS.Lines.SetCurrentLine(i)
                        q_CS.Lines.EndDate = q_CS.EndDate
                        q_CS.Lines.TerminationDate = q_CS.TerminationDate
                    Next

                    ' The Update result is not read; failure is detected through the company's
                    ' GetLastErrorCode just after.
                    q_CS.Update()
                    If SBOcomp.GetLastErrorCode <> 0 Then
                        SBOTools.SetStatusBarMessage("LocaOne : " & "frmAssistantRéintégrationStock_Validation : Impossible de modifier le contrat " & CS.ToString & " : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        SBOTools.AddLog("frmAssistantFinContrat_Validation : RollBack effectué", 3)
                        Exit Sub
                    End If
                    SBOTools.AddLog("FinContrat_Validation : Traitement du CS " & CS.ToString & " : Cloture réussie", 5)

                    ' Inscription de l'événement
                    EventInsertSQL = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " & _
                                    "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & CS.ToString.ToString & ", "
                    ' Same max+1 numbering as the card events, on the contract event table.
                    ' U_ContractID is the contract being closed, and this table gets no trailing
                    ' contract column.
                    EventInsertSQL &= "'" & ObsaTix.Objets.StrClean(q_CS.CustomerCode) & "', "
                    EventInsertSQL &= "'" & Format(DateTime.Now, "yyyyMMdd") & "',"
                    EventInsertSQL &= "'" & Format(DateTime.Now, "HHmm") & "',"
                    EventInsertSQL &= "7,"
                    EventInsertSQL &= "'" & Format(CType(CType(CType(SBOform, SAPbouiCOM.Form).DataSources.UserDataSources.Item("Date").Value, String), Date), "yyyyMMdd") & "',"
                    EventInsertSQL &= "'" & ObsaTix.Objets.StrClean(CType(CType(CType(SBOform, SAPbouiCOM.Form).DataSources.UserDataSources.Item("Commentair").Value, String), String)) & "',"
                    EventInsertSQL &= "'',"
                    EventInsertSQL &= "'',"
                    EventInsertSQL &= "'',"
                    EventInsertSQL &= "'" & ObsaTix.Objets.StrClean(CType(SBOcomp.UserName, String)) & "',"
                    EventInsertSQL &= "'" & ObsaTix.Objets.StrClean(My.Computer.Name) & "'"
                    EventInsertSQL &= " FROM [@IXVINOR_LOCAONE_EVTCS]"
                    LorriNo.SBOTools.AddLog("FinContrat_Validation : " & EventInsertSQL, 6)
                    RecSetTemp.DoQuery(EventInsertSQL)

                    ' Called right after each contract event insert, mirroring AddLastEvtFE.
                    AnnulFinContrat.AddLastEvtCS()

                End If

            Next

            '003
            frmAssistantFinContrat_NumOp = AnnulFinContrat.Save()
            ' Save and UpdateActivity both run before the commit that follows, so they share the
            ' transaction with the changes above.
            modLocaOne.UpdateActivity(pFormUID, frmAssistantFinContrat_NumOp)
            '
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True)

            ' Everything below runs after the commit. An error here reaches the Catch, where
            ' InTransaction decides whether a rollback is attempted.
            LorriNo.SBOTools.AddLog("FinContrat_Validation : Proposition d'edition du document ", 5)
            Grid = CType(SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)
            SelectedRows = Grid.Rows.SelectedRows

            If SBOapp.MessageBox("Voulez vous créer le bon de livraison ?", 1, "Oui", "Non") = 1 Then
                LorriNo.SBOTools.AddLog("FinContrat_Validation : Edition du document ", 4)
                SBOapp.Menus.Item("2051").Activate()
                ' Activating menu 2051 makes its form the active one, and field "4" of that form
                ' receives the customer code from column 1 of the selected row.
                CType(SBOforms.ActiveForm.Items.Item("4").Specific, SAPbouiCOM.EditText).Value = CType(Grid.DataTable.GetValue(1, Grid.GetDataTableRowIndex(SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))), Object).ToString
                ' Reloads the contract header to copy its start date and TermDate into the
                ' document's user fields.
                RecSet.DoQuery("select * from [OCTR] where contractId=" & CType(Grid.DataTable.GetValue(0, Grid.GetDataTableRowIndex(SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))), Object).ToString)
                Try
                    ' Looks up the form of type -140 with the same TypeCount as the active form.
                    ' If this throws, menu 6913 is activated and the previously active form is
                    ' selected again, so that ActiveForm below still means the document form.
                    SBOforms.GetFormByTypeAndCount(-140, SBOforms.ActiveForm.TypeCount)
                Catch ex As Exception
                    Dim fid As String
                    fid = SBOforms.ActiveForm.UniqueID
                    SBOapp.ActivateMenuItem("6913")
                    SBOforms.Item(fid).Select()
                End Try
                CType(SBOforms.GetFormByTypeAndCount(-140, SBOforms.ActiveForm.TypeCount).Items.Item("U_IXVINOR_ContractID").Specific, SAPbouiCOM.EditText).Value = CType(RecSet.Fields.Item("ContractID").Value, Object).ToString
                CType(SBOforms.GetFormByTypeAndCount(-140, SBOforms.ActiveForm.TypeCount).Items.Item("U_IXVINOR_DebPer").Specific, SAPbouiCOM.EditText).Value = Format(RecSet.Fields.Item("StartDate").Value, "yyyyMMdd")
                CType(SBOforms.GetFormByTypeAndCount(-140, SBOforms.ActiveForm.TypeCount).Items.Item("U_IXVINOR_FinPer").Specific, SAPbouiCOM.EditText).Value = Format(RecSet.Fields.Item("TermDate").Value, "yyyyMMdd")
                ' The numbering series stored in U_SoucheP is turned into its name via NNM1 and
                ' picked by description; a failed selection is ignored.
                RecSet.DoQuery("Select seriesName FROM NNM1 Where Series=" & Trim(CType(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params"), SAPbobsCOM.UserTable).UserFields.Fields.Item("U_SoucheP").Value.ToString))
                If Not RecSet.EoF() Then
                    Try
                        CType(SBOforms.ActiveForm.Items.Item("88").Specific, SAPbouiCOM.ComboBox).Select(CType(RecSet.Fields.Item("SeriesName").Value, Object).ToString.Trim, SAPbouiCOM.BoSearchKey.psk_ByDescription)
                    Catch
                    End Try
                End If
                Dim ODLATMX As SAPbouiCOM.Matrix = CType(SBOforms.ActiveForm.Items.Item("38").Specific, SAPbouiCOM.Matrix)
                Dim c_ODLAT1 As SAPbouiCOM.EditText
                Dim currLine As Integer = 1
                ' Split on "µ" yields one extra empty part from the trailing separator, so the
                ' bound Length-2 covers exactly one pass per card. Example: "Grue n°A1µNacelle
                ' n°B2µ" gives three parts and i runs 0 to 1.
                For i As Integer = 0 To EcrLibFE.Split("µ"c).Length - 2
                    c_ODLAT1 = CType(ODLATMX.Columns.Item("1").Cells.Item(currLine).Specific, SAPbouiCOM.EditText)
                    ' First row of each pair: the item from U_ArtLocP and the card's serial, taken
                    ' from the matching position of EcrHorsLoc_IdFe.
                    c_ODLAT1.Value = Trim(CType(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params"), SAPbobsCOM.UserTable).UserFields.Fields.Item("U_ArtLocP").Value.ToString)
                    c_ODLAT1 = CType(ODLATMX.Columns.Item("U_IXVINOR_SERIAL").Cells.Item(currLine).Specific, SAPbouiCOM.EditText)
                    c_ODLAT1.Value = EcrHorsLoc_IdFe.Split("µ"c)(i)
                    ODLATMX.AddRow(1)
                    currLine += 1
                    ' Second row of each pair: item "-" and the card label in column "3". Two
                    ' cards thus give rows 1 to 4: article A1, label, article B2, label.
                    c_ODLAT1 = CType(ODLATMX.Columns.Item("1").Cells.Item(currLine).Specific, SAPbouiCOM.EditText)
                    c_ODLAT1.Value = "-"
                    c_ODLAT1 = CType(ODLATMX.Columns.Item("3").Cells.Item(currLine).Specific, SAPbouiCOM.EditText)
                    ' The cell is clicked so that it has focus; the label is then typed character
                    ' by character through SendKeys.
                    ODLATMX.Columns.Item("3").Cells.Item(currLine).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                    For ii As Integer = 0 To EcrLibFE.Split("µ"c)(i).Length - 1
                        If CStr(EcrLibFE.Split("µ"c)(i)(ii)) <> "µ" Then
                            SBOapp.SendKeys(CStr(EcrLibFE.Split("µ"c)(i)(ii)))
                        End If
                    Next
                    ' "^{TAB}" sends Ctrl+Tab, leaving the label cell after it has been typed.
                    SBOapp.SendKeys("^{TAB}")
                    ' A new row is added between card pairs but not after the last one, so the
                    ' matrix ends on the last label row.
                    If Not i = EcrLibFE.Split("µ"c).Length - 2 Then
                        ODLATMX.AddRow(1)
                        currLine += 1
                    End If
                Next i
            Else
                LorriNo.SBOTools.AddLog("FinContrat_Validation : Pas d'édition du document", 5)
            End If
            LorriNo.SBOTools.AddLog("FinContrat_Validation : Corrige le prochain numéro de contrat de service", 4)
            ' Runs after the commit whether or not the document was prepared. A failure is
            ' reported, but the contract ending already saved stays in place.
            If Not LorriNo.SBOTools.CorrectServiceContractNextKey() Then
                LorriNo.SBOTools.SetStatusBarMessage("LocaOne : " & LorriNo.SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                SBOapp.MessageBox("La fin du contrat a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.", 1, "Ok")
            Else
                LorriNo.SBOTools.SetStatusBarMessage("LocaOne : " & "Fin de contrat effectuée.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                SBOapp.MessageBox("Fin de contrat effectuée.", 1, "Ok")
            End If

            LorriNo.SBOTools.AddLog("FinContrat_Validation : Terminé avec succes", 4)
            ' The form is closed only on this path; each early exit above leaves it open.
            SBOform.Close()

        Catch ex As Exception
            ' The rollback is attempted only while a transaction is open, so errors before
            ' StartTransaction or after the commit do not roll anything back.
            If InTransaction Then
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            End If
            SBOTools.AddLog("frmAssistantFinContrat_Validation : RollBack effectué", 3)
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantFinContrat_Validation : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

End Module
