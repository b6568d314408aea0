' Runs a two-pane SAP Business One wizard that freezes a chosen service contract and moves it, its
' equipment cards and the other contracts sharing those cards to the internal client named in the
' parameters table. ItemEvent routes grid presses, filter clicks and the Suivant/Précédent
' buttons. LoadSelect fills the contract grid, and a row press stores the card code and shows
' contract details. Suivant on the last pane asks for confirmation before Validation runs the
' freeze inside one transaction, records events, commits and offers an amendment document.
' Validation sets the module fields SBOForm, ClientInt and ContractID_AssGel, which UpdateFE
' reads, so UpdateFE must only run after Validation has set them.
Option Explicit On

Imports System.Data.SqlClient
Imports LocaOne.modLocaOne
Imports ObsaTix
Imports LorriNo
Imports LorriNo.SBOTools
Imports Microsoft.Office.Interop

Module frmAssistantGelContrat

#Region "Initialisation du formulaire"

    ''' <summary>
    ''' Number of panes in the wizard. Suivant moves forward until PaneLevel reaches this value;
    ''' pressing it again then asks for confirmation instead of moving.
    ''' </summary>
    Const frmAssistantGelContrat_NbEcran As Integer = 2

    Public IXVINOR_FAssGEL_Count As Integer
    Public frmAssistantGelContrat_NumDoc As String
    ''' <summary>
    ''' Card code of the selected grid row (column 1). It is set when a row is pressed and read by
    ''' Suivant when leaving pane 1, so a row must be selected before moving on.
    ''' </summary>
    Public frmAssistantGelContrat_CardCode As String
    Public frmAssistantGelContrat_TypeDocSource As String
    ''' <summary>
    ''' Internal client code from the parameters table, set by Validation and used by UpdateFE as
    ''' the new customer of each card.
    ''' </summary>
    Dim ClientInt As String
    ''' <summary>
    ''' Form captured by Validation. UpdateFE reads the agency combo and the Date/Commentair data
    ''' sources through it.
    ''' </summary>
    Dim SBOForm As SAPbouiCOM.Form
    Dim SBOFormItems As SAPbouiCOM.Items
    Public frmAssistantGelContrat_NumOp As Integer

    ''' <summary>
    ''' Selected contract number as a string, set by Validation. UpdateFE appends it unquoted to its
    ''' event INSERT.
    ''' </summary>
    Private ContractID_AssGel As String


    ''' <summary>
    ''' Requete de base pour le formuaire
    ''' </summary>
    ''' <remarks></remarks>
    Dim frmAssistantGelContrat_ReqSql As String = "SELECT ContractID AS 'Contrat', CstmrCode as 'Code Client', CstmrName as 'Nom Client', CntctCode as 'Contact', Descriptio as 'Description', " & _
            "StartDate as 'Du', EndDate as 'Au' FROM OCTR WHERE SrvcType='R' AND Status='A' and OCTR.U_TypeLoc='L' and OCTR.CntrcType='S' and OCTR.ContractID NOT IN " & _
            "(SELECT ContractID FROM CTR1 INNER JOIN OINS ON OINS.InsID=CTR1.InsID WHERE ISNULL(OINS.U_IXVINOR_DmdRestitu,'')='Y')"
#End Region

#Region "ItemEvent"

    ''' <summary>
    ''' Gestion de l'evènement ItemEvent
    ''' </summary>
    ''' <param name="pFormUID"></param>
    ''' <param name="pEvent"></param>
    ''' <param name="pBubbleEvent"></param>
    ''' <remarks></remarks>
    Public Sub frmAssistantGelContrat_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        ' Only the item events handled below are acted on. The combo-select branch has no cases,
        ' so combo changes do nothing here.
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Select Case pEvent.ItemUID
                End Select
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "gSelection"
                        frmAssistantGelContrat_gSelection_ItemPressed(pFormUID, pEvent)

                    Case "bSuivant"
                        frmAssistantGelContrat_bSuivant_Click(pFormUID)

                    Case "bPrecedent"
                        frmAssistantGelContrat_bPrecedent_Click(pFormUID)

                End Select
            ' A plain click on bfiltrer passes Nothing as the column, while a header press on the
            ' grid passes the clicked column id to the same filter routine.
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Select Case pEvent.ItemUID
                    Case "bfiltrer"
                        frmAssistantGelContrat_bFiltre_Click(pFormUID, Nothing)
                End Select
            ' A double-click on the grid acts like Suivant, but only when the button is enabled,
            ' which requires at least one selected row.
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                If pEvent.ItemUID = "gSelection" Then
                    If SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True Then
                        frmAssistantGelContrat_bSuivant_Click(pFormUID)
                    End If
                End If
            ' Form layout settings are saved on close.
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                SBOTools.FormSaveSettings("LocaOne", pFormUID, True, False)
        End Select
    End Sub

#End Region

#Region "Sous Procédures/Fonctions"

    ''' <summary>
    ''' Recupération de la liste des contrats
    ''' </summary>
    ''' <param name="pFormUID"></param>
    ''' <remarks></remarks>
    Public Sub frmAssistantGelContrat_LoadSelect(ByVal pFormUID As String)
        ' Column order matters: the grid query puts ContractID in column 0 and the customer code
        ' in column 1, and later code reads those indexes. Only contracts that match the fixed
        ' OCTR filters are listed, and any contract with a linked card whose DmdRestitu flag is
        ' 'Y' is left out.
        Try
            CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(frmAssistantGelContrat_ReqSql)

            ' Definition de la combo Agence Interne
            loadAgence(pFormUID, "cAgenceInt")
        Catch ex As Exception
            ' Any error is only shown on the status bar. If the grid load fails, the agency combo
            ' is not loaded either.
            SetStatusBarMessage("LocaOne : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' Handles presses on the contract grid. A header press filters by that column, and a row press
    ''' selects just that row. In every case it then syncs the Suivant button, the info box and the
    ''' stored card code with the current selection.
    ''' </summary>
    Public Sub frmAssistantGelContrat_gSelection_ItemPressed(ByVal pFormUID As String, pEvent As SAPbouiCOM.ItemEvent)
        Try
            Dim oGrid As SAPbouiCOM.Grid = CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)

            ' Presses on the row-header column skip selection and filtering, but the
            ' enable/display logic below still runs.
            If pEvent.ColUID <> "RowsHeader" Then
                ' Row -1 is the column header. Example: pressing the header of 'Nom Client' calls
                ' the filter with that column id.
                If pEvent.Row = -1 Then
                    frmAssistantGelContrat_bFiltre_Click(pFormUID, pEvent.ColUID)
                Else
                    ' Clearing before adding keeps the selection to a single row, so later reads
                    ' of SelectedRows.Item(0) refer to the row just pressed.
                    oGrid.Rows.SelectedRows.Clear()
                    oGrid.Rows.SelectedRows.Add(pEvent.Row)
                End If
            End If

            If oGrid.Rows.SelectedRows.Count > 0 Then
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
            Else
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If

            Dim grdCntrt As SAPbouiCOM.Grid = SBOApp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            Dim oSelected As SAPbouiCOM.SelectedRows = grdCntrt.Rows.SelectedRows

            Dim oMatrix As SAPbouiCOM.EditText = SBOApp.Forms.Item(pFormUID).Items.Item("tInfos").Specific

            ' With no selection the info box is emptied and hidden. Focus is first moved to
            ' numserie so that tInfos is not the active item when it is hidden.
            If oSelected.Count = 0 Then
                oMatrix.Value = String.Empty
                SBOApp.Forms.Item(pFormUID).Items.Item("numserie").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                SBOApp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = False

            Else
                ' Fills the info box from GetInfosContrat using the contract number in column 0 of
                ' the first selected row.
                oMatrix.Value = GetInfosContrat(grdCntrt.DataTable.GetValue(0, oSelected.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))

                SBOApp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = True

                frmAssistantGelContrat_CardCode = grdCntrt.DataTable.GetValue(1, oSelected.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))
            End If

        Catch ex As Exception
            SetStatusBarMessage("LocaOne : frmAssistantGelContrat_gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' Advances the wizard one pane. On the last pane it asks for confirmation and, on Oui, runs
    ''' Validation.
    ''' </summary>
    Public Sub frmAssistantGelContrat_bSuivant_Click(ByVal pFormUID As String)
        ' Any press of Suivant leaves a previous pane to return to, so Précédent is enabled first.
        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True

        ' Si le Formulaire est au premier Onglet et qu'on souhaite passer à l'onglet suivant alors on recharge les condition specifique
        If SBOforms.Item(pFormUID).PaneLevel = 1 Then
            ' The specific conditions are reloaded for frmAssistantGelContrat_CardCode, the value
            ' stored by the last row press, each time pane 1 is left.
            ShowContratsConditionsSpecifics(frmAssistantGelContrat_CardCode)
        End If

        ' With NbEcran = 2: from pane 1 the level becomes 2 and the caption changes to Terminer; a
        ' press on pane 2 falls to the Else branch and asks for confirmation.
        If SBOforms.Item(pFormUID).PaneLevel < frmAssistantGelContrat_NbEcran Then
            SBOforms.Item(pFormUID).PaneLevel += +1
            If SBOforms.Item(pFormUID).PaneLevel = frmAssistantGelContrat_NbEcran Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If
        Else
            Dim retMsg As Integer
            Dim msgDemande As String = "Confirmez-vous le gel du contrat "

            Dim oGrid As SAPbouiCOM.Grid = SBOApp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            Dim oSelected As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows

            ' The question names the contract number from column 0 of the first selected row.
            msgDemande &= "n°" & oGrid.DataTable.GetValue(0, oSelected.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString & " ?"
            ' MessageBox returns the 1-based index of the button chosen, so 1 means Oui and 2
            ' means Non.
            retMsg = SBOApp.MessageBox(msgDemande, , "Oui", "Non")
            If retMsg = 1 Then
                'traitement
                frmAssistantGelContrat_Validation(pFormUID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Steps back one pane, restores the Suivant caption and disables Précédent once pane 1 is
    ''' reached.
    ''' </summary>
    Public Sub frmAssistantGelContrat_bPrecedent_Click(ByVal pFormUID As String)
        ' Si le Formulaire n'est pas au premier Onglet, alors on ferrme l'Onglet
        If SBOforms.Item(pFormUID).PaneLevel > 1 Then

            ' Going back always leaves a pane below the last, so the caption is reset even if it
            ' was not Terminer.
            SBOforms.Item(pFormUID).PaneLevel += -1

            ' le bouton Suivant est retitré sur Suivant
            CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Suivant"

            ' Si le Formulaire est au premier Onglet, alors on désactive le bouton Precedent
            If SBOforms.Item(pFormUID).PaneLevel <= 1 Then SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False

        Else ' si il n'y a pas d'onglet precedent, on désactive la fonction
            ' Already on pane 1, so there is nothing to go back to.
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Reassigns one equipment card to ClientInt, sets its internal agency when one is chosen, and
    ''' appends a freeze event row for it. On update failure it rolls back and returns without a
    ''' result, so the caller tests SBOTools.InTransaction after each call.
    ''' </summary>
    Public Sub frmAssistantGelContrat_UpdateFE(ByVal pInsID As String)
        ' Reaffectation au client interne
        Dim SBOcstmEqp As SAPbobsCOM.CustomerEquipmentCards = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
        Dim ErrCode, Ret As Integer
        Dim ErrMsg As String = ""
        Dim cmd As String = ""
        Dim SBORecordSetTmp As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' The return value of GetByKey is not tested; the Update result below is what decides
        ' success.
        SBOcstmEqp.GetByKey(pInsID)
        SBOcstmEqp.CustomerCode = ClientInt
        ' The agency field is written only when the combo has a selection. Validation requires one
        ' only when GestionAgencesInternes is true.
        If CType(SBOForm.Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected IsNot Nothing Then
            SBOcstmEqp.UserFields.Fields.Item("U_IXVINOR_AgenceInt").Value = CType(SBOForm.Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected.Value
        End If
        Ret = SBOcstmEqp.Update()
        If Ret <> 0 Then
            SBOcomp.GetLastError(ErrCode, ErrMsg)
            SetStatusBarMessage("LocaOne : Impossible de réaffecter un equipement au client interne ! Err#" & ErrCode.ToString & ":" & ErrMsg, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            ' This rollback ends the transaction opened by Validation, and the event INSERT below
            ' is then skipped.
            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            AddLog("frmAssistantGelContrat_Validation : RollBack effectué", LogLevel.Important)
            Return
        End If
        AddLog("Gel_Validation : Traitement de la FE " & pInsID.ToString & " : Reaffectation au client interne réussie", LogLevel.Notify)

        ' Ajout d'une ligne dans la table des evènement FE
        AddLog("Gel_Validation : Traitement de la FE " & pInsID.ToString & " : Ajout de l'enregistrement dans la table évènement", LogLevel.Notify)
        ' New code = highest numeric code + 1, and Name gets the same value. Example: existing
        ' codes 1, 2, 7 give 8; on an empty table MAX is NULL and COALESCE yields '0'. Codes must
        ' all cast to integer or the query fails.
        cmd = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractId) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & pInsID.ToString & ", "
        ' CustomerCode was set to ClientInt above, so the event records the internal client, not
        ' the former customer.
        cmd &= "'" & StrClean(SBOcstmEqp.CustomerCode) & "', "
        cmd &= "'" & Format(Date.Now, "yyyyMMdd") & "',"
        ' Time is stored as a four-digit string, e.g. 14:05 becomes '1405'.
        cmd &= "'" & Format(Date.Now, "HHmm") & "',"
        ' Nature 3 is written for this operation, as in the contract event row in Validation.
        cmd &= "3,"     ' Status "Gel"
        cmd &= "'" & Format(CDate(SBOForm.DataSources.UserDataSources.Item("Date").Value), "yyyyMMdd") & "',"
        cmd &= "'" & StrClean(CType(SBOForm.DataSources.UserDataSources.Item("Commentair").Value.ToString, String)) & "',"
        cmd &= "'',"
        cmd &= "'',"
        cmd &= "'',"
        cmd &= "'" & StrClean(SBOcomp.UserName) & "',"
        cmd &= "'" & StrClean(My.Computer.Name) & "',"
        ' ContractID_AssGel is appended without quotes as a numeric value and must already hold
        ' the selected contract number.
        cmd &= ContractID_AssGel.ToString
        cmd &= " FROM [@IXVINOR_LOCAONE_EVTFE]"
        AddLog("Gel_Validation : " & cmd, LogLevel.Data)
        SBORecordSetTmp.DoQuery(cmd)

    End Sub

    ''' <summary>
    ''' Traitement du gel du contrat
    ''' </summary>
    ''' <param name="pFormUID"></param>
    ''' <remarks></remarks>
    '''
    Public Sub frmAssistantGelContrat_Validation(ByVal pFormUID As String)
        ' Freezes the selected contract. It checks inputs and parameters, collects the linked
        ' cards and other contracts, and runs every change inside one transaction, rolling back at
        ' the first failure. It commits before offering the document, so declining or failing the
        ' document does not undo the freeze.
        Dim errCode As Integer
        Dim Ret As Integer
        Dim ErrMsg As String = ""
        Dim cmd As String = ""
        'Collection des FE de la location
        Dim CollFE As New Collection

        'Collection des FE déliées
        Dim CollFEDelie As New Collection

        'Collection des Autres Contrats de services liés à la location
        Dim CollAutCS As New Collection

        'Collection des Autres FE liés aux contrats de services liés à la FE
        Dim CollFEAutCS As New Collection

        Dim cLD As New GelLD

        Try
            AddLog("Gel_Validation : Début", LogLevel.Important)
            ' The checks below run before any transaction starts, so returning here needs no
            ' rollback.
            If GetValEditText(pFormUID, "Date") = "" Then
                AddLog("Gel_Validation : Date d'opération vide", LogLevel.Important)
                SBOApp.MessageBox("Veuillez renseigner la date de l'opération")
                Return
            End If

            ' The agency is mandatory only when internal agency management is active.
            If GestionAgencesInternes() Then
                If CType(SBOforms.Item(pFormUID).Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then
                    AddLog("Gel_Validation : Agence interne non valide", LogLevel.Important)
                    SBOApp.MessageBox("Veuillez renseigner une agence interne")
                    Return
                End If
            End If

            Dim SBORecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim SBORecordSet1 As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim SBOcontract As SAPbobsCOM.ServiceContracts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

            SBOForm = SBOforms.Item(pFormUID)
            SBOFormItems = SBOForm.Items
            Dim grdcontrats As SAPbouiCOM.Grid = SBOFormItems.Item("gSelection").Specific

            ' The parameters are read from the row with key 1 of that user table. Without an
            ' internal client the freeze is refused.
            SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").GetByKey(1)
            ClientInt = Trim(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_ClientInt").Value.ToString)
            If ClientInt.Trim = "" Then
                SetStatusBarMessage("LocaOne : frmAssistantGelContrat_Validation : Gel du contrat impossible : " & _
                                     "Vous n'avez pas défini de client interne ! (paramétrage)", _
                                     SAPbouiCOM.BoMessageTime.bmt_Long, _
                                     True)
                Return
            End If
            AddLog("Gel_Validation : ClientInt=" & ClientInt, LogLevel.Debugg)
            ' The selected grid row is mapped to its DataTable row before reading column 0, so a
            ' sorted or filtered grid still yields the right contract number.
            ContractID_AssGel = grdcontrats.DataTable.GetValue(0, grdcontrats.GetDataTableRowIndex(grdcontrats.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))
            cLD.ContractID = ContractID_AssGel
            ' Alimentation de la collection des élements à conservoir
            cLD.AddElements(ContractID_AssGel, clsAnnulation.enTypeElement.ContratDeService)
            ' Lists every (contract, card) pair for cards linked to the selected contract,
            ' including the selected contract's own rows, and registers both sides with cLD.
            SBORecordSet.DoQuery("select ContractID, InsID from CTR1 where INSID in(select Insid from CTR1 where ContractID=" & ContractID_AssGel.ToString & ")")
            Do While SBORecordSet.EoF = False
                cLD.AddElements(SBORecordSet.Fields.Item(0).Value.ToString, clsAnnulation.enTypeElement.ContratDeService)
                cLD.AddElements(SBORecordSet.Fields.Item(1).Value.ToString, clsAnnulation.enTypeElement.FicheEquipement)
                SBORecordSet.MoveNext()
            Loop

            ' Checked before the transaction starts: an existing service call on the contract
            ' stops the process.
            If checkServicesCallsOnCS(ContractID_AssGel.ToString) Then
                AddLog("Gel_Validation : Validation impossible, un appel de service existe sur ce contrat", LogLevel.Important)
                SBOApp.MessageBox("Validation impossible, un appel de service existe sur ce contrat")
                Return
            End If

            'demarre la transaction
            StartTransaction()
            'recupere les feuilles d'equipement
            SBORecordSet.DoQuery("SELECT insID FROM CTR1 WHERE ContractID=" & ContractID_AssGel)
            Do Until SBORecordSet.EoF = True
                ' The InsID is also the key, which lets CollFE.Contains test membership below. A
                ' repeated InsID would raise an exception, which is caught below and rolls back.
                CollFE.Add(SBORecordSet.Fields.Item("insID").Value, SBORecordSet.Fields.Item("insID").Value)
                SBORecordSet.MoveNext()
            Loop

            ' Récupération des contrats de services autres sur les feuilles d'equipements
            SBORecordSet.DoQuery("SELECT ContractID FROM CTR1 WHERE insID IN (SELECT insID FROM CTR1 WHERE ContractID=" & ContractID_AssGel & ") AND ContractID<>" & ContractID_AssGel)
            Do Until SBORecordSet.EoF = True
                CollAutCS.Add(SBORecordSet.Fields.Item("ContractID").Value)
                SBORecordSet.MoveNext()
            Loop
            ' Récupération des fiches d'equipement autres, liés au contrat de services autres, liés à la fiche de location
            SBORecordSet.DoQuery("SELECT DISTINCT InsID FROM CTR1 WHERE ContractID IN (SELECT ContractID FROM CTR1 WHERE insID IN (SELECT insID FROM CTR1 WHERE ContractID=" & ContractID_AssGel & ") AND ContractID<>" & ContractID_AssGel & ")")
            Do Until SBORecordSet.EoF = True
                CollFEAutCS.Add(SBORecordSet.Fields.Item("InsID").Value)
                SBORecordSet.MoveNext()
            Loop

            'Délie les feuilles d'equipement
            AddLog("Gel_Validation : Délinkage des FE", LogLevel.Debugg)
            ' Every card is unlinked before the contract and cards are changed, and relinked after
            ' all updates. The first unlink failure rolls back everything.
            For Each invtNum As Integer In CollFE
                If Not UnLinkCustomerEquipmentCard(invtNum) Then
                    SetStatusBarMessage("LocaOne : frmAssistantGelContrat_Validation : Erreur lors du UnLink de la FE " & _
                                        invtNum.ToString & " : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    AddLog("frmAssistantGelContrat_Validation : RollBack effectué", LogLevel.Important)
                    Return
                End If
                CollFEDelie.Add(invtNum)
            Next

            ' Traitements sur les CS
            AddLog("Gel_Validation : Traitement des CS (Maj du status différé et affectation au client interne)", LogLevel.Debugg)
            ' The contract number is held as a string and converted with CInt for GetByKey.
            If Not SBOcontract.GetByKey(CInt(ContractID_AssGel)) Then
                SBOTools.SetStatusBarMessage("LocaOne : frmAssistantGelContrat_Validation : Impossible d'accéder au contrat de service numéro " & ContractID_AssGel.ToString, _
                                     SAPbouiCOM.BoMessageTime.bmt_Long, True)
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                AddLog("frmAssistantGelContrat_Validation : RollBack effectué", LogLevel.Important)
                Return
            End If
            ' The original customer is captured in cLD before CustomerCode is overwritten;
            ' swapping these lines would record ClientInt instead.
            cLD.Client = SBOcontract.CustomerCode
            SBOcontract.Status = SAPbobsCOM.BoSvcContractStatus.scs_Frozen
            SBOcontract.CustomerCode = ClientInt
            SBOcontract.UserFields.Fields.Item("U_IXVINOR_SUIVIREN").Value = "-"
            Ret = SBOcontract.Update()
            If Ret <> 0 Then
                SBOcomp.GetLastError(errCode, ErrMsg)
                SBOTools.SetStatusBarMessage("LocaOne : Impossible de geler le contrat de service de location ! Err#" & errCode.ToString & ":" & ErrMsg, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Important, False, "Opération annulée")
                SBOTools.AddLog("frmAssistantGelContrat_Validation : RollBack effectué", LogLevel.Important)
                Exit Sub
            Else
                AddLog("Gel_Validation : Traitement des CS (Maj du status différé et affectation au client interne) : Réussi", LogLevel.Notify)
            End If

            ' Traitement sur les FE
            AddLog("Gel_Validation : Traitement des FE (affectation au client interne)", LogLevel.Debugg)
            ' After each card, a closed transaction means UpdateFE rolled back and already
            ' reported the error, so processing stops.
            For Each CustomerEquipementID As Integer In CollFE
                frmAssistantGelContrat_UpdateFE(CustomerEquipementID)
                If Not SBOTools.InTransaction Then Exit Sub
                cLD.AddLastEvtFE()
            Next

            AddLog("Gel_Validation : Traitement des FE des CS des FE associées au CS (affectation au client interne)", LogLevel.Debugg)
            For Each CustomerEquipementID As Integer In CollFEAutCS
                ' Cards already handled in the previous loop are skipped. Example: card 12 linked
                ' to both contracts is in CollFE and CollFEAutCS but is updated once.
                If Not CollFE.Contains(CustomerEquipementID) Then
                    frmAssistantGelContrat_UpdateFE(CustomerEquipementID)
                    If Not SBOTools.InTransaction Then Exit Sub
                    cLD.AddLastEvtFE()
                End If
            Next

            ' Traitement des Autres CS
            AddLog("Gel_Validation : Traitement des Autres CS (affectation au client interne)", LogLevel.Debugg)
            For Each CsNum As Integer In CollAutCS
                ' Contracts that cannot be loaded are skipped silently. For loaded ones, success
                ' is judged by GetLastErrorCode rather than the Update return value.
                If SBOcontract.GetByKey(CsNum) Then
                    SBOcontract.CustomerCode = ClientInt
                    SBOcontract.Update()
                    If SBOcomp.GetLastErrorCode <> 0 Then
                        SBOTools.SetStatusBarMessage("LocaOne : frmAssistantGelContrat_Validation : Impossible de modifier le contrat " & _
                                                     CsNum.ToString & " : " & SBOcomp.GetLastErrorDescription, _
                                                     SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Important, False, "Opération annulée")
                        SBOTools.AddLog("frmAssistantGelContrat_Validation : RollBack effectué", LogLevel.Important)
                        Exit Sub
                    End If
                End If
            Next

            ' Only the selected contract's cards are relinked; the cards of the other contracts
            ' were not unlinked above.
            AddLog("Gel_Validation : Relinkage des FE", LogLevel.Debugg)
            For Each invtNum As Integer In CollFE
                If Not ReLinkCustomerEquipmentCard(invtNum) Then
                    SBOTools.SetStatusBarMessage("LocaOne : frmAssistantGelContrat_Validation : Echec lors du relinkage de la FE " & _
                                        invtNum.ToString & " : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    AddLog("frmAssistantGelContrat_Validation : RollBack effectué", LogLevel.Important)
                    Return
                End If
            Next

            ' Ajout d'une ligne dans la table des evènement CS
            AddLog("Gel_Validation : Traitement du contrat " & ContractID_AssGel.ToString & " : Ajout de l'enregistrement dans la table évènement", LogLevel.Notify)
            ' Same key scheme as the card events: max numeric code + 1, or '0' on an empty table,
            ' used for both code and name.
            cmd = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & ContractID_AssGel & ", "
            ' SBOcontract is the object reused by the loop above; its customer code was set to
            ' ClientInt there or at the freeze step, so the event records the internal client.
            cmd &= "'" & StrClean(SBOcontract.CustomerCode) & "', "
            cmd &= "'" & Format(Date.Now, "yyyyMMdd") & "',"
            cmd &= "'" & Format(Date.Now, "HHmm") & "',"
            cmd &= "3,"     ' Status "Gel"
            cmd &= "'" & Format(CDate(CType(SBOForm.DataSources.UserDataSources.Item("Date").Value, DateTime)), "yyyyMMdd") & "',"
            cmd &= "'" & StrClean(SBOForm.DataSources.UserDataSources.Item("Commentair").Value.ToString) & "',"
            cmd &= "'',"
            cmd &= "'',"
            cmd &= "'',"
            cmd &= "'" & StrClean(SBOcomp.UserName) & "',"
            cmd &= "'" & StrClean(My.Computer.Name) & "'"
            cmd &= " FROM [@IXVINOR_LOCAONE_EVTCS]"
            AddLog("Gel_Validation : " & cmd, LogLevel.Data)
            SBORecordSet1.DoQuery(cmd)
            cLD.AddLastEvtCS()

            frmSelectionModeleContrat.ResetParam()
            Dim grdSelection As SAPbouiCOM.Grid = SBOApp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            Dim oSelectedCtrt As SAPbouiCOM.SelectedRows = grdSelection.Rows.SelectedRows

            AddLog("Gel_Validation : Proposition d'édition du document", LogLevel.Notify)
            ' The operation number returned by cLD.Save is stored on the end-of-contract wizard
            ' module and passed to UpdateActivity, and both run before the commit.
            frmAssistantFinContrat.frmAssistantFinContrat_NumOp = cLD.Save
            UpdateActivity(pFormUID, frmAssistantFinContrat.frmAssistantFinContrat_NumOp)
            ' Everything after this commit happens outside the transaction, and failures there do
            ' not undo the freeze.
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, LogLevel.Important, False, "Opération annulée")

            If SBOApp.MessageBox("Voulez-vous générer le document ""Avenant de Gel de Contrat""?", , "Oui", "Non") = 1 Then
                AddLog("Gel_Validation : Edition du document", LogLevel.Debugg)
                ' The card code for the document comes from column 1 of the selected row, mapped
                ' through GetDataTableRowIndex like the contract number.
                frmSelectionModeleContrat.CardCode = grdSelection.DataTable.GetValue(1, grdSelection.GetDataTableRowIndex(oSelectedCtrt.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))
                frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                frmSelectionModeleContrat.PrefixDoc = "Av_Gel"
                frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                frmSelectionModeleContrat.insID = Nothing

                ' ReDim to CollFE.Count gives indexes 0 to Count. Example: 3 cards give 4 slots. A
                ' card whose item group does not start with A, IMO or OCC keeps its slot at 0,
                ' because l advances for every card.
                ReDim frmSelectionModeleContrat.insID(CollFE.Count)
                Dim l As Integer = 0
                For Each invtNum As Integer In CollFE
                    SBORecordSet.DoQuery("SELECT 1 FROM OINS inner join OITM on OITM.ItemCode=OINS.ItemCode inner join OITB on OITM.ItmsGrpCod=OITB.ItmsGrpCod WHERE InsiD=" & invtNum.ToString & " and (ItmsGrpNam like 'A%' or ItmsGrpNam like 'IMO%' OR OITB.ItmsGrpNam LIKE 'OCC%')")
                    If Not SBORecordSet.EoF Then
                        frmSelectionModeleContrat.insID(l) = invtNum
                    End If
                    l += 1
                Next

                frmSelectionModeleContrat.Operation = cLD.NumOperation
                frmSelectionModeleContrat.ContractID = grdSelection.DataTable.GetValue(0, grdSelection.GetDataTableRowIndex(oSelectedCtrt.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))
                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
            Else
                AddLog("Gel_Validation : Pas d'édition du document", LogLevel.Notify)
            End If

            AddLog("Gel_Validation : Corrige le prochain numéro de contrat de service", LogLevel.Notify)
            ' The next-key correction runs after commit, so its failure is only reported; the
            ' freeze stays in place.
            If Not CorrectServiceContractNextKey() Then
                SetStatusBarMessage("LocaOne : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                SBOApp.MessageBox("Le gel du contrat a été effectué, mais la correction des appels de service a échouée. Merci de contacter votre support.")
            Else
                SetStatusBarMessage("LocaOne : Gel du contrat effectué.", SAPbouiCOM.BoMessageTime.bmt_Medium, False)
                SBOApp.MessageBox("Gel du contrat effectué.")
            End If
            AddLog("Gel_Validation : Fermeture de la fenêtre de l'assistant", LogLevel.Notify)
            ' The wizard closes only after a complete run; every early Return leaves the form
            ' open.
            SBOForm.Close()
        Catch ex As Exception
            'ajout d'une fonction de roolback à la transaction
            If SBOTools.InTransaction Then
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Important, False, "Opération annulée")
            End If
            SBOTools.AddLog("frmAssistantGelContrat_Validation : RollBack effectué", LogLevel.Important)
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantGelContrat_Validation : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

#End Region

End Module
