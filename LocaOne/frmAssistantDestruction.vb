' Drives a two-pane wizard that terminates one equipment card chosen in the gSelection grid. It
' works on either the internal-client fleet or a customer fleet, depending on
' frmAssistantDestruction_TypeMateriel. frmAssistantDestruction_ItemEvent routes UI events: a row
' click keeps a single row selected and enables bSuivant, and bSuivant moves through the panes and
' asks for confirmation on the last one before frmAssistantDestruction_Validation dispatches to
' the routine for that fleet. Both routines run their checks, open a transaction, set the card to
' Terminated, append a history row, save through clsAnnulDestruction and commit, then offer
' document generation and close the form. The module fields are shared by every handler, so
' TypeMateriel must be set before the form is loaded.
Imports LorriNo
Imports ObsaTix.Objets

Module frmAssistantDestruction

    ''' <summary>
    ''' Chooses both the grid query loaded by frmAssistantDestruction_LoadSelect and the validation
    ''' routine called by frmAssistantDestruction_Validation.
    ''' </summary>
    Public Enum enTypeMateriel
        ParcSociete
        ParcClient
    End Enum

    Public IXVINOR_FAssDES_Count As Integer

    ''' <summary>
    ''' Pane count of the wizard: once PaneLevel reaches 2, bSuivant is captioned "Terminer" and its
    ''' next press starts the confirmation instead of advancing.
    ''' </summary>
    Const frmAssistantDestruction_NbEcran As Integer = 2
    ''' <summary>
    ''' Internal-fleet query: cards whose customer is the internal client listed in the params
    ''' table, whose status is not 'T' and whose U_STATUT_FIN is '4'. The column order is relied on
    ''' by position: 0 is insID (the key), 3 is the internal serial shown in the confirmation, 5 is
    ''' the customer code.
    ''' </summary>
    Dim frmAssistantDestruction_ReqSql As String = "select insID as 'FE', itemCode as 'Code Article', itemName as 'Description article', internalSN as 'Numero de série', manufSN as 'Num. série fabric.', customer as 'Code Client', custmrName as 'Intitulé Client', GroupName as 'Groupe du client' FROM OINS LEFT JOIN OCRD ON CardCode=customer LEFT JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode where customer in (select U_ClientInt from [@IXVINOR_LOCAONE_PARAMS]) and status<>'T' and U_STATUT_FIN='4'"
    ''' <summary>
    ''' Customer-fleet query: cards of customers whose code starts with 'C' and have status 'A'. It
    ''' excludes cards on any contract of type 'S' that is not in status 'T', and cards whose serial
    ''' still has a positive quantity in OSRQ. The columns match the other query, so the positional
    ''' reads work for both modes.
    ''' </summary>
    Dim frmAssistantDestruction_ParcClient_ReqSql As String = "select insID as 'FE', itemCode as 'Code Article', itemName as 'Description article', internalSN as 'Numero de série', manufSN as 'Num. série fabric.', customer as 'Code Client', custmrName as 'Intitulé Client', GroupName as 'Groupe du client' FROM OINS LEFT JOIN OCRD ON CardCode=customer LEFT JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode where customer like 'C%' and status='A' and insid not in (select distinct insid from ctr1 inner join octr on octr.contractid=ctr1.contractid where CntrcType='S' and Status<>'T') and not exists (select 1 from osrn inner join OSRQ on osrq.ItemCode=osrn.ItemCode and  osrq.SysNumber=osrn.SysNumber where OSRQ.Quantity>0 and DistNumber=internalSN)"
    ''' <summary>
    ''' Written into U_ContractID of the history row by the customer-fleet path only; the
    ''' internal-fleet path writes the Operation number there instead.
    ''' </summary>
    Dim ContractID_AssDest As String = "" ' Numéro du contrat concerné
    ''' <summary>
    ''' Public so the caller can choose the mode before the form loads; the default is the internal
    ''' fleet.
    ''' </summary>
    Public frmAssistantDestruction_TypeMateriel As enTypeMateriel = enTypeMateriel.ParcSociete

    ''' <summary>
    ''' Receives the number returned by oAnul.Save in the customer-fleet path and is passed to
    ''' UpdateActivity.
    ''' </summary>
    Private frmAssistantDestruction_NumOp As Integer

    Public frmAssistantDestruction_NumDoc As String
    Public frmAssistantDestruction_CardCode As String
    Public frmAssistantDestruction_TypeDocSource As String

    ''' <summary>
    ''' pBubbleEvent is never changed here, so the platform goes on processing every event after
    ''' this handler.
    ''' </summary>
    Sub frmAssistantDestruction_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Select Case pEvent.ItemUID
                End Select

            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "gSelection"
                        frmAssistantDestruction_gSelection_ItemPressed(pFormUID, pEvent)
                    Case "bSuivant"
                        frmAssistantDestruction_bSuivant_Click(pFormUID)
                    Case "bPrecedent"
                        frmAssistantDestruction_bPrecedent_Click(pFormUID)
                End Select
            ' The filter button passes Nothing as the column, unlike a header click in gSelection,
            ' which passes the clicked column id.
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Select Case pEvent.ItemUID
                    Case "bfiltrer"
                        frmAssistantDestruction_bFiltre_Click(pFormUID, Nothing)
                End Select

            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                Select Case pEvent.ItemUID
                    Case "gSelection"
                        ' A double-click acts as a shortcut for Next. The Enabled guard means it
                        ' cannot advance or validate unless a row is selected.
                        If SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled Then
                            frmAssistantDestruction_bSuivant_Click(pFormUID)
                        End If
                End Select

            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Stores the form's layout settings under the "LocaOne" key when the wizard
                ' closes, including the close at the end of validation.
                SBOTools.FormSaveSettings("LocaOne", pFormUID, True, False)

        End Select
    End Sub

    ''' <summary>
    ''' Errors are shown in the status bar with their stack trace and are not rethrown, so the form
    ''' stays open with whatever did load.
    ''' </summary>
    Sub frmAssistantDestruction_LoadSelect(ByVal pFormUID As String)
        Try
            If frmAssistantDestruction_TypeMateriel = enTypeMateriel.ParcSociete Then
                ' Charge le grid
                CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(frmAssistantDestruction_ReqSql)
            Else
                ' Charge le grid
                CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(frmAssistantDestruction_ParcClient_ReqSql)
            End If
            ' Charge les combos
            loadAgence(pFormUID, "cAgenceInt")

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", 20, True)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps exactly one row selected and keeps bSuivant and the tInfos box in line with that
    ''' selection. A click on the RowsHeader column skips the selection logic but still refreshes
    ''' the button and tInfos.
    ''' </summary>
    Sub frmAssistantDestruction_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific
            If pEvent.ColUID <> "RowsHeader" Then
                ' Row -1 is the column header: a header click filters on that column instead of
                ' selecting. A data-row click clears the previous selection before adding the row,
                ' so at most one row is ever selected. Column 5 (customer code) is passed on to
                ' ShowContratsConditionsSpecifics.
                If pEvent.Row = -1 Then
                    ' Click sur la ligne d'entete, filtrage
                    frmAssistantDestruction_bFiltre_Click(pFormUID, pEvent.ColUID)
                Else
                    ' On supprime les précédentes selections
                    oGrid.Rows.SelectedRows.Clear()
                    ' On selectionne l'enregistrement
                    oGrid.Rows.SelectedRows.Add(pEvent.Row)
                    ' Affichage des conditions contractuelles
                    ShowContratsConditionsSpecifics(oGrid.DataTable.GetValue(5, pEvent.Row))
                End If
            End If
            ' The Next button follows the selection: it is enabled with one or more selected rows
            ' and disabled with none.
            If oGrid.Rows.SelectedRows.Count > 0 Then
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
            Else
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If


            Dim oGridInfo As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            Dim oSelectedRows As SAPbouiCOM.SelectedRows = oGridInfo.Rows.SelectedRows
            Dim oEditInfo As SAPbouiCOM.EditText = SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific

            ' Count is used as a Boolean, so any non-zero count shows tInfos. The box is filled by
            ' GetInfosFE from column 0 (insID) of the first selected row in row order.
            If oSelectedRows.Count Then
                oEditInfo.Value = GetInfosFE(oGridInfo.DataTable.GetValue(0, oSelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = True
            Else
                oEditInfo.Value = String.Empty
                ' Focus is moved to numserie before tInfos is hidden, so the item being hidden
                ' does not hold the focus.
                SBOapp.Forms.Item(pFormUID).Items.Item("numserie").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = False
            End If

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDestruction_gSelection_ItemPressed : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", 20, True)
        End Try
    End Sub

    ''' <summary>
    ''' The same button both advances the panes and, on the last pane, triggers validation. It
    ''' always enables bPrecedent first.
    ''' </summary>
    Sub frmAssistantDestruction_bSuivant_Click(ByVal pFormUID As String)
        Dim iRetCode As Integer
        Dim sLst As String
        Dim oGrid As SAPbouiCOM.Grid
        Dim oSelectedRows As SAPbouiCOM.SelectedRows
        Dim iSelectedRows As Integer

        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True

        ' Trace: starting on pane 1, the first press moves to pane 2 and renames the button
        ' "Terminer". On the next press, PaneLevel 2 is not below 2, so the confirmation branch
        ' runs.
        If SBOforms.Item(pFormUID).PaneLevel < frmAssistantDestruction_NbEcran Then
            SBOforms.Item(pFormUID).PaneLevel += 1
            If SBOforms.Item(pFormUID).PaneLevel = frmAssistantDestruction_NbEcran Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If
        Else
            sLst = "Confirmez-vous la destruction des numeros de série "
            oGrid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            oSelectedRows = oGrid.Rows.SelectedRows
            iSelectedRows = oSelectedRows.Count
            ' Takes the internal serial (column 3) of the first selected row only, followed by ",
            ' ".
            sLst += oGrid.DataTable.GetValue(3, oSelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString + ", "

            ' Cuts the trailing ", " and appends " ?". For serial SN01 this gives "...numeros de
            ' série SN01 ?".
            sLst = sLst.Substring(0, sLst.Length - 2) + " ?"
            ' MessageBox returns the 1-based index of the button pressed, so 1 means "Oui". Any
            ' other answer leaves the wizard on its last pane.
            iRetCode = SBOapp.MessageBox(sLst, 1, "Oui", "Non", "")
            If iRetCode = 1 Then
                frmAssistantDestruction_Validation(pFormUID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the customer-fleet mode moves back; in internal-fleet mode the click changes nothing.
    ''' Going back always restores the "Suivant" caption, and the button disables itself once pane 1
    ''' is reached.
    ''' </summary>
    Sub frmAssistantDestruction_bPrecedent_Click(ByVal pFormUID As String)
        If frmAssistantDestruction_TypeMateriel = enTypeMateriel.ParcClient Then
            If SBOforms.Item(pFormUID).PaneLevel > 1 Then
                SBOforms.Item(pFormUID).PaneLevel -= 1
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Suivant"
                If SBOforms.Item(pFormUID).PaneLevel <= 1 Then
                    SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
                End If
            Else
                SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns False, after logging and showing the first matching contract id, when the card sits
    ''' on a contract of service type 'R' in status 'F'. It returns True otherwise. CInt throws if
    ''' pInsId is not numeric, and the callers catch that in their handlers.
    ''' </summary>
    Function CheckFrozenServiceContract(pInsId As String) As Boolean
        Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRs.DoQuery("Select T0.ContractId from CTR1 T0 inner join OCTR T1 on T1.ContractID=T0.ContractID where T1.SrvcType='R' and T0.InsID=" + CInt(pInsId).ToString + " and T1.Status='F'")
        If Not oRs.EoF Then
            SBOTools.AddLog("Destruction_Validation : Validation impossible, un contrat gelé existe sur cette fiche équipement", 3)
            SBOapp.MessageBox("Cette fiche équipement est actuellement dans un contrat gelé (n° " + oRs.Fields.Item(0).Value.ToString + "). La destruction est impossible.", 1, "Ok", "", "")
            CheckFrozenServiceContract = False
        Else
            CheckFrozenServiceContract = True
        End If
        ' Releases the DI API recordset on both outcomes, because the function creates its own
        ' recordset on each call.
        Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
    End Function

    ''' <summary>
    ''' Single entry point from the confirmation; it relies on TypeMateriel still matching the query
    ''' that filled the grid.
    ''' </summary>
    Public Sub frmAssistantDestruction_Validation(ByVal pFormUID As String)
        If frmAssistantDestruction_TypeMateriel = enTypeMateriel.ParcClient Then
            frmAssistantDestruction_Validation_ParcClient(pFormUID)
        Else
            frmAssistantDestruction_Validation_ParcSociete(pFormUID)
        End If
    End Sub

    ''' <summary>
    ''' Checks the date, open service calls and frozen contracts before StartTransaction, so those
    ''' early exits need no rollback. Every later step (card update, history row, save) runs inside
    ''' one transaction.
    ''' </summary>
    Public Sub frmAssistantDestruction_Validation_ParcClient(ByVal pFormUID As String)
        Dim oCus As SAPbobsCOM.CustomerEquipmentCards
        Dim iRetCode As Integer
        Dim iErrCode As Integer
        Dim sErrMsg As String = ""
        Dim sSql As String = ""
        Dim oForm As SAPbouiCOM.Form
        Dim oItems As SAPbouiCOM.Items
        Dim oGrid As SAPbouiCOM.Grid
        Dim strCardCode As String = ""
        Dim oAnul As clsAnnulDestruction = New clsAnnulDestruction

        Try
            ' Recuperation des elements SBO
            oForm = SBOforms.Item(pFormUID)
            oItems = oForm.Items
            oGrid = oItems.Item("gSelection").Specific
            SBOTools.AddLog("Destruction_Validation_ParcClient : Début", 3)
            ' Verif date
            If SBOTools.GetValEditText(pFormUID, "Date") = "" Then
                ' The date is only tested for emptiness here; CDate later converts it, and an
                ' unparsable value throws inside the transaction and is rolled back by the Catch.
                SBOTools.AddLog("Destruction_Validation_ParcClient : Date non valide", 3)
                ' Pas de date, on affiche un message et on sort
                SBOapp.MessageBox("Veuillez renseigner la date de l'opération", 1, "Ok", "", "")
                Exit Sub
            End If

            Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim oRes As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oCus = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            Dim oContrat As SAPbobsCOM.ServiceContracts
            oContrat = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

            Dim strInsID As String
            ' GetDataTableRowIndex maps the selected grid row to its DataTable row, so the right
            ' insID (column 0) is read even when the grid is sorted or filtered.
            strInsID = oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))
            If LocaOne.checkServicesCallsOnFE(strInsID.ToString) = True Then
                SBOTools.AddLog("Destruction_Validation_ParcClient : Validation impossible, un appel de service existe sur ce contrat", 3)
                SBOapp.MessageBox("Validation impossible, un appel de service existe sur cette FE", 1, "Ok", "", "")
                Exit Sub
            End If
            If CheckFrozenServiceContract(strInsID) = False Then
                Exit Sub
            End If
            ' From here, every failure path must end the transaction: explicit rollbacks on known
            ' errors, the Catch on exceptions.
            SBOTools.StartTransaction()
            ' traitement du passage au terminé du contrat de maintenance
            SBOTools.AddLog("Destruction_Validation_ParcClient : Traitement de la FE (passage au statut terminé)", 4)
            oCus.GetByKey(strInsID)
            ' Called after GetByKey and before any field is changed, so it receives the card in
            ' its prior state.
            oAnul.SaveInfoFE(strInsID, oCus)
            ' The customer code is captured before the update and reused in the history row and
            ' the document parameters.
            strCardCode = oCus.CustomerCode
            oCus.StatusOfSerialNumber = SAPbobsCOM.BoSerialNumberStatus.sns_Terminated
            iRetCode = oCus.Update
            ' A non-zero Update result is a failure: GetLastError supplies the code and message,
            ' and the whole transaction is rolled back.
            If iRetCode <> 0 Then
                Call SBOcomp.GetLastError(iErrCode, sErrMsg)
                SBOTools.SetStatusBarMessage("LocaOne : Impossible de clôturer la fiche equipement : " + "Err#" + iErrCode.ToString + ":" + sErrMsg, 5, True)
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                SBOTools.AddLog("Destruction_Validation_ParcClient : RollBack effectué", 3)
                Exit Sub
            Else
                SBOTools.AddLog("Destruction_Validation_ParcClient : Traitement de la FE " + strInsID.ToString + " : passage au statut ""Terminé"" réussie", 5)
            End If
            ' Mise a jours historique
            sSql = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) " & _
            "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & CInt(strInsID).ToString + ", "
            ' The INSERT…SELECT builds the new Code and Name as max(code)+1 over the existing
            ' rows, or '0' when the table is empty. For example, existing codes 1 to 41 give "42".
            ' The FROM clause is appended after the value list.
            sSql = sSql + "'" + StrClean(strCardCode) + "', "
            sSql = sSql + "'" + Format(Date.Now, "yyyyMMdd") + "',"
            sSql = sSql + "'" + Format(Date.Now, "HHmm") + "',"
            ' Nature code 13 marks this customer-fleet operation; the internal-fleet path writes
            ' 8.
            sSql = sSql + "13,"
            ' U_Date1 is the operation date typed on the form, while U_Date and U_Heure take the
            ' current clock, both as yyyyMMdd and HHmm strings.
            sSql = sSql + "'" + Format(CDate(oForm.DataSources.UserDataSources.Item("Date").Value), "yyyyMMdd") + "',"
            ' Free text from the form and the environment goes through StrClean before being
            ' placed between quotes in the SQL text.
            sSql = sSql + "'" + StrClean(oForm.DataSources.UserDataSources.Item("Commentair").Value.ToString) + "',"
            sSql = sSql + "'',"
            sSql = sSql + "'',"
            sSql = sSql + "'',"
            sSql = sSql + "'" + StrClean(SBOcomp.UserName) + "',"
            sSql = sSql + "'" + StrClean(My.Computer.Name) + "',"
            ' Last value in the list, so no trailing comma before the FROM appended next.
            sSql = sSql + "'" + ContractID_AssDest.ToString + "' "

            sSql = sSql + " FROM [@IXVINOR_LOCAONE_EVTFE]"
            SBOTools.AddLog("Destruction_Validation_ParcClient : " + sSql, 6)
            oRes.DoQuery(sSql)
            ' Runs only after the history INSERT, inside the same transaction.
            oAnul.AddLastEvtFE()

            Dim oGrid1 As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            Dim oSelectedRows As SAPbouiCOM.SelectedRows = oGrid1.Rows.SelectedRows
            ' Clears the document form's parameters before this operation sets its own values
            ' below.
            frmSelectionModeleContrat.ResetParam()


            SBOTools.AddLog("Destruction_Validation_ParcClient : Proposition d'edition du document ", 5)
            ' The number returned by Save is kept in the module field and passed to
            ' UpdateActivity, still before the commit.
            frmAssistantDestruction_NumOp = oAnul.Save
            UpdateActivity(pFormUID, frmAssistantDestruction_NumOp)
            ' Commits before offering document generation. Declining it, or a later failure,
            ' therefore does not undo the termination, and the Catch finds no open transaction.
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
            iRetCode = SBOapp.MessageBox("Voulez-vous générer le document ""Destruction de matériel""?", 1, "Oui", "Non", "")
            If iRetCode = 1 Then
                SBOTools.AddLog("Destruction_Validation_ParcClient : Edition du document ", 4)
                'Utilisée dans la transaction d'annulation pour suppression des documents édités d'une ressource 
                'de la même opération
                frmSelectionModeleContrat.Operation = oAnul.NumOperation
                frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                frmSelectionModeleContrat.CardCode = strCardCode
                frmSelectionModeleContrat.PrefixDoc = "Av_Destruction"
                frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                ' The array has upper bound 1; index 0 receives this card's id.
                frmSelectionModeleContrat.insID = New Integer(1) {}
                frmSelectionModeleContrat.insID(0) = Integer.Parse(strInsID)
                ' Opens the template-selection form with the parameters set just above.
                Call frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
            Else
                SBOTools.AddLog("Destruction_Validation_ParcClient : Pas d'édition du document", 5)
            End If

            SBOTools.AddLog("Destruction_Validation_ParcClient : Corrige le prochain numéro de contrat de service", 5)
            ' Runs after the commit. A failure here only reports it, and the form is closed in
            ' both cases.
            If Not SBOTools.CorrectServiceContractNextKey() Then
                SBOTools.SetStatusBarMessage("LocaOne : " + SBOTools.LastErrorString, 5, True)
                SBOapp.MessageBox("La rupture du contrat a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.", 1, "Ok", "", "")
            Else
                SBOTools.SetStatusBarMessage("LocaOne : Destruction effectuée.", 5, False)
                SBOapp.MessageBox("Destruction effectuée.", 1, "Ok", "", "")
            End If

            SBOTools.AddLog("Destruction_Validation : Fermeture de la fenêtre de l'assistant", 5)
            ' Closing raises FORM_CLOSE, which saves the form settings through the item-event
            ' handler.
            oForm.Close()

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : Destruction_Validation_ParcClient : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", 20, True)
            ' Rolls back only when a transaction is still open. Exceptions raised before
            ' StartTransaction or after the commit have none to end.
            If SBOTools.InTransaction Then
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
            SBOTools.AddLog("Destruction_Validation_ParcClient : RollBack effectué", 3)

        End Try
    End Sub

    ''' <summary>
    ''' The internal-fleet version differs from the customer-fleet one in several ways. It requires
    ''' an internal agency when GestionAgencesInternes is on and reads the internal client code from
    ''' the params table. It checks frozen contracts before service calls, unlinks the card from its
    ''' contracts and moves the card to the internal client before terminating it. Its history row
    ''' carries nature 8 and the Operation number.
    ''' </summary>
    Public Sub frmAssistantDestruction_Validation_ParcSociete(ByVal pFormUID As String)
        Dim sClientInt As String
        Dim NewContract As Microsoft.VisualBasic.Collection
        Dim Contracts As Microsoft.VisualBasic.Collection
        Dim Operation As Integer
        Dim oContrat As SAPbobsCOM.ServiceContracts
        Dim oCus As SAPbobsCOM.CustomerEquipmentCards
        Dim iRetCode As Integer
        Dim iErrCode As Integer
        Dim sErrMsg As String = ""
        Dim sSql As String = ""
        Dim oForm As SAPbouiCOM.Form
        Dim oItems As SAPbouiCOM.Items
        Dim oGrid As SAPbouiCOM.Grid
        Dim strCardCode As String = ""
        Dim oAnul As clsAnnulDestruction = New clsAnnulDestruction

        ' Contracts collects the ids of contracts that have a line on the card; NewContract
        ' receives the insID once the card has been unlinked.
        Contracts = New Microsoft.VisualBasic.Collection
        NewContract = New Microsoft.VisualBasic.Collection

        Try
            ' Recuperation des elements SBO
            oForm = SBOforms.Item(pFormUID)
            oItems = oForm.Items
            oGrid = oItems.Item("gSelection").Specific
            SBOTools.AddLog("Destruction_Validation : Début", 3)
            ' Verif date
            If SBOTools.GetValEditText(pFormUID, "Date") = "" Then
                SBOTools.AddLog("Destruction_Validation : Date non valide", 3)
                ' Pas de date, on affiche un message et on sort
                SBOapp.MessageBox("Veuillez renseigner la date de l'opération", 1, "Ok", "", "")
                Exit Sub
            End If

            ' Vérification de la présence de l'agence interne
            If GestionAgencesInternes() = True Then
                ' Selected is Nothing when no agency has been picked in the combo.
                If CType(oItems.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then
                    SBOTools.AddLog("Destruction_Validation : Agence interne non valide", 3)
                    ' Pas d'agence interne affectée, on affiche un message et on sort
                    SBOapp.MessageBox("Veuillez renseigner une agence interne", 1, "Ok", "", "")
                    Exit Sub
                End If
            End If

            Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim oRes As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oCus = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            oContrat = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            ' Recupération du code client interne
            SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").GetByKey(1)
            sClientInt = Trim(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_ClientInt").Value.ToString)
            SBOTools.AddLog("Destruction_Validation : ClientInt=" + sClientInt, 4)

            Dim strInsID As String
            strInsID = oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))
            If CheckFrozenServiceContract(strInsID) = False Then
                Exit Sub
            End If
            If LocaOne.checkServicesCallsOnFE(strInsID.ToString) = True Then
                SBOTools.AddLog("Destruction_Validation : Validation impossible, un appel de service existe sur ce contrat", 3)
                SBOapp.MessageBox("Validation impossible, un appel de service existe sur cette FE", 1, "Ok", "", "")
                Exit Sub
            End If
            SBOTools.StartTransaction()
            ' Récupération id dans loca one historique fiche equipement
            Operation = GetCSLocFromFE(strInsID)

            ' Operation comes from GetCSLocFromFE inside the transaction and later fills
            ' U_ContractID. The card is then registered with oAnul as a FicheEquipement element.
            oAnul.AddElements(strInsID.ToString, clsAnnulation.enTypeElement.FicheEquipement)

            ' recuperation des contrats lies a cette fiche equipement
            oRs.DoQuery("SELECT ContractID FROM CTR1 WHERE insID IN (" + CInt(strInsID).ToString + ")")
            ' Each CTR1 line that references the card adds its ContractID to Contracts and
            ' registers it with oAnul as a ContratDeService element.
            While Not oRs.EoF
                Contracts.Add(oRs.Fields.Item("ContractID").Value)
                oAnul.AddElements(oRs.Fields.Item("ContractID").Value.ToString, clsAnnulation.enTypeElement.ContratDeService)
                oRs.MoveNext()
            End While
            ' traitement du delink police/FE/contrat
            SBOTools.AddLog("Destruction_Validation : Délinkage des FE", 4)
            ' The card is unlinked only when at least one contract line was found. A failed unlink
            ' rolls back everything done so far.
            If Contracts.Count > 0 Then
                If SBOTools.UnLinkCustomerEquipmentCard(strInsID) = False Then
                    SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDestruction_Validation : Erreur lors du UnLink de la FE " + strInsID.ToString + " : " + SBOTools.LastErrorString, 20, True)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    SBOTools.AddLog("frmAssistantDestruction_Validation : RollBack effectué", 3)
                    Exit Sub
                End If
                NewContract.Add(strInsID)
            End If

            ' traitement du changement de statut de la FE
            SBOTools.AddLog("Destruction_Validation : Traitement de la FE (affectation au client interne)", 4)
            ' Loads the card, records its id on oAnul and hands its prior state to SaveInfoFE
            ' before any field changes.
            oCus.GetByKey(strInsID)
            oAnul.IdFE = strInsID
            oAnul.SaveInfoFE(strInsID, oCus)
            ' After this line oCus.CustomerCode is the internal client, so the history row below
            ' stores the internal client's code, not the previous customer's.
            oCus.CustomerCode = sClientInt

            'Agence Interne : FE
            If CType(oForm.Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected IsNot Nothing Then
                ' The agency field is written only when an agency is selected, so with agency
                ' management off and no choice it keeps its stored value.
                oCus.UserFields.Fields.Item("U_IXVINOR_AgenceInt").Value = CType(oForm.Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected.Value
            End If


            oCus.StatusOfSerialNumber = SAPbobsCOM.BoSerialNumberStatus.sns_Terminated
            iRetCode = oCus.Update
            If iRetCode <> 0 Then
                Call SBOcomp.GetLastError(iErrCode, sErrMsg)
                SBOTools.SetStatusBarMessage("LocaOne : Impossible de réaffecter un equipement au client interne ! " + "Err#" + iErrCode.ToString + ":" + sErrMsg, 5, True)
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                SBOTools.AddLog("frmAssistantDestruction_Validation : RollBack effectué", 3)
                Exit Sub
            Else
                SBOTools.AddLog("Destruction_Validation : Traitement de la FE " + strInsID.ToString + " : Reaffectation au client interne réussie", 5)
            End If
            ' Mise a jours historique
            sSql = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) " & _
            "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & CInt(strInsID).ToString + ", "
            sSql = sSql + "'" + StrClean(oCus.CustomerCode) + "', "
            sSql = sSql + "'" + Format(Date.Now, "yyyyMMdd") + "',"
            sSql = sSql + "'" + Format(Date.Now, "HHmm") + "',"
            sSql = sSql + "8,"
            sSql = sSql + "'" + Format(CDate(oForm.DataSources.UserDataSources.Item("Date").Value), "yyyyMMdd") + "',"
            sSql = sSql + "'" + StrClean(oForm.DataSources.UserDataSources.Item("Commentair").Value.ToString) + "',"
            sSql = sSql + "'',"
            sSql = sSql + "'',"
            sSql = sSql + "'',"
            sSql = sSql + "'" + StrClean(SBOcomp.UserName) + "',"
            sSql = sSql + "'" + StrClean(My.Computer.Name) + "',"
            ' Operation is an integer and goes in unquoted as the last value, for U_ContractID.
            sSql = sSql + Operation.ToString

            sSql = sSql + " FROM [@IXVINOR_LOCAONE_EVTFE]"
            SBOTools.AddLog("Destruction_Validation : " + sSql, 6)
            oRes.DoQuery(sSql)
            oAnul.AddLastEvtFE()

            Dim oGrid1 As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            Dim oSelectedRows As SAPbouiCOM.SelectedRows = oGrid1.Rows.SelectedRows
            frmSelectionModeleContrat.ResetParam()


            SBOTools.AddLog("Destruction_Validation : Proposition d'edition du document ", 5)
            ' Unlike the customer-fleet path, the returned number is not kept and no
            ' UpdateActivity call follows.
            oAnul.Save()
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
            iRetCode = SBOapp.MessageBox("Voulez-vous générer le document ""Destruction de matériel""?", 1, "Oui", "Non", "")
            If iRetCode = 1 Then
                SBOTools.AddLog("Destruction_Validation : Edition du document ", 4)
                'Utilisée dans la transaction d'annulation pour suppression des documents édités d'une ressource 
                'de la même opération
                frmSelectionModeleContrat.Operation = oAnul.NumOperation
                frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                ' CardCode is not assigned in this path, unlike the customer-fleet one.
                frmSelectionModeleContrat.PrefixDoc = "Av_Destruction"
                frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                frmSelectionModeleContrat.insID = New Integer(1) {}
                frmSelectionModeleContrat.insID(0) = Integer.Parse(strInsID)
                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
            Else
                SBOTools.AddLog("Destruction_Validation : Pas d'édition du document", 5)
            End If

            SBOTools.AddLog("Destruction_Validation : Corrige le prochain numéro de contrat de service", 5)
            If Not SBOTools.CorrectServiceContractNextKey() Then
                SBOTools.SetStatusBarMessage("LocaOne : " + SBOTools.LastErrorString, 5, True)
                SBOapp.MessageBox("La rupture du contrat a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.", 1, "Ok", "", "")
            Else
                SBOTools.SetStatusBarMessage("LocaOne : Destruction effectuée.", 5, False)
                SBOapp.MessageBox("Destruction effectuée.", 1, "Ok", "", "")
            End If

            SBOTools.AddLog("Destruction_Validation : Fermeture de la fenêtre de l'assistant", 5)
            ' Reached whether or not CorrectServiceContractNextKey succeeded; the card change is
            ' already committed.
            oForm.Close()

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDestruction_Validation : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", 20, True)
            ' The same guard as in the customer-fleet path: only a transaction still open at the
            ' time of the exception is rolled back.
            If SBOTools.InTransaction Then
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
            SBOTools.AddLog("frmAssistantDestruction_Validation : RollBack effectué", 3)

        End Try
    End Sub

End Module
