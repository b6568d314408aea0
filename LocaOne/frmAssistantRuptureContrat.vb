' Runs a two-pane wizard that terminates an active service contract. The item-event handler routes
' grid clicks, the Next and Previous buttons and the early-termination checkbox. LoadSelect fills
' the grid "gSelection" with either rental or maintenance contracts, depending on the form type.
' Selecting a row enables "bSuivant", shows the contract details and stores the customer code in a
' module field. Validation then terminates the contract inside a transaction, clears
' equipment-card fields, writes event rows and records every change in an undo object. After the
' commit it offers to print an amendment and to prepare a penalty invoice.
Option Explicit On

Imports Microsoft.VisualBasic
Imports System.Data
Imports System

Imports SAPbobsCOM
Imports SAPbouiCOM
Imports ObsaTix
Imports ObsaTix.Objets
Imports LorriNo
Imports LorriNo.SBOTools
Module frmAssistantRuptureContrat
    Public MG2S_FAssRUPT_Count As Integer
    Private Const frmAssistantRuptureContrat_NbEcran As Integer = 2
    ''' <summary>
    ''' Public state shared with other forms. CardCode is set from grid column 1 when a row is
    ''' picked, and NumOp holds the operation number that the undo object's Save returns in
    ''' Validation.
    ''' </summary>
    Public frmAssistantRuptureContrat_NumDoc As String
    Public frmAssistantRuptureContrat_CardCode As String
    Public frmAssistantRuptureContrat_TypeDocSource As String
    Public frmAssistantRuptureContrat_NumOp As Integer
    ''' <summary>
    ''' Lists active contracts (Status 'A') with SrvcType 'R', CntrcType 'S' and U_TypeLoc 'L'.
    ''' Column 0 must stay ContractID and column 1 the customer code, because the grid code reads
    ''' values by those positions.
    ''' </summary>
    Private frmAssistantRuptureContrat_ReqSql As String = "SELECT ContractID AS 'Contrat', CstmrCode as 'Code Client', CstmrName as 'Nom Client', CntctCode as 'Contact', Descriptio as 'Description', StartDate as 'Du', EndDate as 'Au' FROM OCTR WHERE SrvcType='R' AND Status='A' and OCTR.U_TypeLoc='L' and OCTR.CntrcType='S'"
    ''' <summary>
    ''' Same columns and filters as the rental query, but U_TypeLoc must be 'A' or 'E'. Keep the
    ''' column order in step with the other query.
    ''' </summary>
    Private frmAssistantRuptureContratEntretien_ReqSql As String = "SELECT ContractID AS 'Contrat', CstmrCode as 'Code Client', CstmrName as 'Nom Client', CntctCode as 'Contact', Descriptio as 'Description', StartDate as 'Du', EndDate as 'Au' FROM OCTR WHERE SrvcType='R' AND Status='A' and (OCTR.U_TypeLoc='A' OR OCTR.U_TypeLoc='E') and OCTR.CntrcType='S'"

    ''' <summary>
    ''' Dispatches the wizard's UI events by event type and item UID. Items that are not handled
    ''' here pass through without any effect.
    ''' </summary>
    Public Sub frmAssistantRuptureContrat_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType

            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Select Case pEvent.ItemUID
                End Select

            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "gSelection" 'Lignes du grid
                        frmAssistantRuptureContrat_gSelection_ItemPressed(pFormUID, pEvent)
                    Case "bSuivant"
                        frmAssistantRuptureContrat_bSuivant_Click(pFormUID)
                    Case "bPrecedent"
                        frmAssistantRuptureContrat_bPrecedent_Click(pFormUID)
                    ' When the early-termination checkbox is toggled, the penalty checkbox, its
                    ' label and the extra comment field are shown only while AntRupt is "Y".
                    Case "chAntRupt"
                        With SBOapp.Forms.Item(pFormUID)
                            Dim tmpbool As Boolean = (.DataSources.UserDataSources.Item("AntRupt").ValueEx = "Y")
                            ' Puts focus on the comment field before the toggled items change
                            ' visibility.
                            .Items.Item("Commentair").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            .Items.Item("chWithPen").Visible = tmpbool
                            .Items.Item("lAntDet").Visible = tmpbool
                            .Items.Item("tCommAnt").Visible = tmpbool
                            ' Unchecking clears WithPen and AntComm. Validation writes AntComm
                            ' into both event tables whatever the checkbox state, so stale text
                            ' would otherwise be saved.
                            If (tmpbool = False) Then
                                .DataSources.UserDataSources.Item("WithPen").ValueEx = "N"
                                .DataSources.UserDataSources.Item("AntComm").ValueEx = ""
                            End If
                        End With
                End Select

            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Select Case pEvent.ItemUID
                    Case "bfiltrer"
                        ' Passing Nothing as the column means the filter is not tied to a clicked
                        ' column header.
                        frmAssistantRuptureContrat_bFiltre_Click(pFormUID, Nothing)
                End Select

            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                Select Case pEvent.ItemUID
                    Case "gSelection"
                        ' A double-click advances only when Next is enabled, which the grid
                        ' handler allows only while a row is selected.
                        If SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True Then
                            frmAssistantRuptureContrat_bSuivant_Click(pFormUID)
                        End If
                End Select
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Stores the form's layout settings under "LocaOne" when it closes.
                SBOTools.FormSaveSettings("LocaOne", pFormUID, True, False)
        End Select
    End Sub

    Public Sub frmAssistantRuptureContrat_LoadSelect(ByVal pFormUID As String)
        Try
            ' Only the "IXVINOR_FAssRUPT" type loads rental contracts. Any other form type gets the
            ' maintenance list.
            If SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssRUPT" Then
                ' Running the query on the grid's own DataTable replaces all of its rows with the
                ' result.
                CType(CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable, SAPbouiCOM.DataTable).ExecuteQuery(frmAssistantRuptureContrat_ReqSql)
            Else
                CType(CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable, SAPbouiCOM.DataTable).ExecuteQuery(frmAssistantRuptureContratEntretien_ReqSql)
            End If

        Catch ex As System.Exception

            SetStatusBarMessage("LocaOne : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps a single selected grid row, enables Next to match, and shows details of the chosen
    ''' contract or hides them when nothing is selected.
    ''' </summary>
    Public Sub frmAssistantRuptureContrat_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Dim oGrid As SAPbouiCOM.Grid
            oGrid = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific
            ' Clicks on the row-header column skip both sorting and reselection, but the Next and
            ' info updates below still run.
            If pEvent.ColUID <> "RowsHeader" Then
                ' Row -1 means a column header was clicked, and that column is handed to the
                ' filter routine.
                If pEvent.Row = -1 Then
                    'clique sur un header de colonne
                    Call frmAssistantRuptureContrat_bFiltre_Click(pFormUID, pEvent.ColUID)
                Else
                    ' Clearing before adding keeps the selection to one row, which Validation
                    ' relies on when it reads item 0.
                    oGrid.Rows.SelectedRows.Clear()
                    oGrid.Rows.SelectedRows.Add(pEvent.Row)
                End If
            End If
            ' Next is enabled exactly when at least one row is selected.
            If oGrid.Rows.SelectedRows.Count > 0 Then
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
            Else
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If
            Dim oSelgrid As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            Dim oSelRows As SAPbouiCOM.SelectedRows = oSelgrid.Rows.SelectedRows
            Dim oEditText As SAPbouiCOM.EditText = SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific
            ' The count acts as a Boolean, so any nonzero count counts as a selection.
            If oSelRows.Count Then
                ' Grid column 0 (ContractID) is converted to an integer for GetInfosContrat. CInt
                ' throws on a non-numeric value, and the Catch below turns that into a status-bar
                ' message.
                oEditText.Value = GetInfosContrat(CInt(oSelgrid.DataTable.GetValue(0, oSelRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))))
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = True
                ' Column 1 is the customer code from the query, kept for code outside this
                ' routine.
                frmAssistantRuptureContrat_CardCode = oSelgrid.DataTable.GetValue(1, oSelRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))
            Else
                oEditText.Value = String.Empty
                ' With no selection, the info box is emptied, focus moves to "numserie" and the
                ' box is hidden.
                SBOapp.Forms.Item(pFormUID).Items.Item("numserie").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = False
            End If
        Catch ex As System.Exception
            SetStatusBarMessage("LocaOne : frmAssistantRuptureContrat_gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Steps back one pane, restores the Next caption to "Suivant" and disables Previous once pane
    ''' 1 is reached. Pane 1 is the lowest, so at or below it the method only disables the button.
    ''' </summary>
    Public Sub frmAssistantRuptureContrat_bPrecedent_Click(ByVal pFormUID As String)
        If SBOforms.Item(pFormUID).PaneLevel > 1 Then
            With SBOforms.Item(pFormUID)
                .PaneLevel -= 1
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Suivant"
                If (SBOforms.Item(pFormUID).PaneLevel <= 1) Then
                    SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
                End If
            End With
        Else
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Terminates the selected contract. Checks that need no writes come first: an operation date,
    ''' an internal customer parameter, and no service call on the contract. Data changes then run
    ''' between StartTransaction and the commit, each recorded in oAnnul so the operation can be
    ''' undone. Document and invoice prompts run after the commit.
    ''' </summary>
    Public Sub frmAssistantRuptureContrat_Validation(ByVal pFormUID As String)
        Const frmAssistantRuptureContrat_MethodeName = "RuptureContrat_Validation : "
        '******
        'Déclaration des variables
        '******
        Dim sErr As String = ""
        Dim vErr As Integer
        Dim lErrCode As Integer
        Dim strClientInt As String
        Dim oItem As SAPbouiCOM.Items
        Dim oForm As SAPbouiCOM.Form
        Dim oGrid As SAPbouiCOM.Grid
        Dim i As Integer
        Dim sSQL As String = ""
        Dim strIdIns As New Collection
        Dim Salesorders As New Collection
        Dim strIdContrat As New Collection
        ' Declared as Object so that either undo class can be used through the same late-bound
        ' calls (ContractID, AddElements, Save and the others).
        Dim oAnnul As Object
        Dim strContrat As String
        ' The form type picks the undo record. The maintenance wizard ("IXVINOR_FAssRUPTE") uses
        ' clsAnnulRuptureCE, and every other type uses clsAnnulRuptureLD.
        If SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssRUPTE" Then
            oAnnul = New clsAnnulRuptureCE
        Else
            oAnnul = New clsAnnulRuptureLD
        End If
        Dim oRecordset As SAPbobsCOM.Recordset
        Dim oRecordset2 As SAPbobsCOM.Recordset
        Dim oEditText As SAPbouiCOM.EditText
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oServiceContract As SAPbobsCOM.ServiceContracts
        Dim oBPLocal As SAPbobsCOM.CustomerEquipmentCards
        Dim idIns As Integer
        Try
            AddLog(frmAssistantRuptureContrat_MethodeName & "Début", Enumerations.Notifytype.Trace)
            ' An empty operation date stops the wizard before any object is fetched or written.
            If GetValEditText(pFormUID, "Date") = "" Then
                AddLog(frmAssistantRuptureContrat_MethodeName & "Date d'opération non valide", Enumerations.Notifytype.Message)
                SBOapp.MessageBox("Veuillez renseigner la date de l'opération")
                Exit Sub
            End If

            '******
            'Récupération des objets
            '******
            oRecordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecordset2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oBPLocal = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            oServiceContract = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            oForm = SBOforms.Item(pFormUID)
            oItem = oForm.Items
            oGrid = oItem.Item("gSelection").Specific

            ' Loads row key 1 of the parameter table. Its fields (U_ClientInt, U_ArtPen, U_Souche,
            ' U_SoucheE) are read from this loaded row further down.
            SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").GetByKey(1)
            strClientInt = Trim(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_ClientInt").Value.ToString)
            ' No transaction has started yet, so leaving here needs no rollback.
            If strClientInt.Equals("") Then
                SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRuptureContrat_Validation : Rupture du contrat impossible : Vous n'avez pas défini de client interne ! (paramétrage)", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Exit Sub
            End If
            AddLog(frmAssistantRuptureContrat_MethodeName & "ClientInt=" & strClientInt, Enumerations.Notifytype.Message)

            ' Takes the first selected grid row in selection order and maps it to its DataTable
            ' row, then reads column 0 (ContractID) as a string.
            strContrat = CType(oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(CType(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder), Int32))), String)
            oAnnul.ContractID = strContrat

            ' An existing service call blocks the termination. No transaction is open at this
            ' point, so nothing is written before the exit.
            If checkServicesCallsOnCS(strContrat.ToString) Then
                AddLog(frmAssistantRuptureContrat_MethodeName & "Validation impossible, un appel de service existe sur ce contrat (" & strContrat.ToString & ")", Enumerations.Notifytype.Message)
                SBOapp.MessageBox("Validation impossible, un appel de service existe sur ce contrat")
                AddLog(frmAssistantRuptureContrat_MethodeName & "Rollback effectué", Enumerations.Notifytype.Trace)
                Exit Sub
            End If

            oAnnul.AddElements(strContrat, clsAnnulation.enTypeElement.ContratDeService)

            ' Each equipment card on the contract goes into the undo object and into strIdIns,
            ' which the loop that clears card fields uses later.
            oRecordset.DoQuery("SELECT insID FROM CTR1 WHERE ContractID=" & strContrat)
            While Not oRecordset.EoF()
                oAnnul.AddElements(oRecordset.Fields.Item("insID").Value.ToString, clsAnnulation.enTypeElement.FicheEquipement)
                strIdIns.Add(oRecordset.Fields.Item("insID").Value)
                oRecordset.MoveNext()
            End While

            ' Finds every contract that shares one of these equipment cards, including the
            ' selected one. One row is returned per CTR1 line. For example, if contract 12 holds
            ' cards 101 and 102 and card 101 also sits on contract 8, the rows are 12, 12 and 8.
            oRecordset.DoQuery("SELECT ContractID FROM CTR1 WHERE insID IN (SELECT insID FROM CTR1 WHERE ContractID=" & strContrat & ")")
            While Not oRecordset.EoF()
                oAnnul.AddElements(oRecordset.Fields.Item("ContractID").Value.ToString, clsAnnulation.enTypeElement.ContratDeService)
                strIdContrat.Add(oRecordset.Fields.Item("ContractID").Value)
                oRecordset.MoveNext()
            End While

            '******
            'Mise à jour du statut du contrat
            '******
            AddLog(frmAssistantRuptureContrat_MethodeName & "mise à jour du status Terminé et de la date d'expiration du contrat " & strContrat.ToString, Enumerations.Notifytype.Message)
            ' Reads the contract again and reads column 1, which the queries fill with the
            ' customer code. So cardName holds a code, not a name.
            strContrat = CType(oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(CType(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder), Int32))), String)
            Dim cardName As String = oGrid.DataTable.GetValue(1, oGrid.GetDataTableRowIndex(CType(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder), Int32))).ToString
            ' From here on, every early exit and the Catch block roll the transaction back.
            StartTransaction()
            ' CType to Integer throws on a non-numeric ID. The Catch block then rolls back.
            If oServiceContract.GetByKey(CType(strContrat, Integer)) = False Then
                SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRuptureContrat_Validation : Impossible d'accéder au contrat de service numéro " & strContrat.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                AddLog(frmAssistantRuptureContrat_MethodeName & "Rollback effectué", Enumerations.Notifytype.Trace)
                Exit Sub
            End If
            ' The old customer and end date go into the undo object before they are overwritten
            ' below.
            oAnnul.client = oServiceContract.CustomerCode
            oAnnul.DateDeFinDuContrat = oServiceContract.EndDate

            ' Termination date and end date both take the wizard's Date field, and the custom
            ' end-of-contract field copies the same value.
            oServiceContract.Status = SAPbobsCOM.BoSvcContractStatus.scs_Terminated
            oServiceContract.TerminationDate = SBOTools.DStr2Date(GetValEditText(pFormUID, "Date"))
            oServiceContract.EndDate = oServiceContract.TerminationDate
            '******
            ' maj du champ Fin du contrat
            '******
            oServiceContract.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = oServiceContract.TerminationDate
            '******
            'maj du champ Suivi Renouvellement
            '******
            oServiceContract.UserFields.Fields.Item("U_IXVINOR_SUIVIREN").Value = "-"
            ' Each contract line's end date is aligned with the new contract end date, so no line
            ' runs past the termination.
            For i = 0 To oServiceContract.Lines.Count - 1
                oServiceContract.Lines.SetCurrentLine(i)
                oServiceContract.Lines.EndDate = oServiceContract.EndDate
            Next
            ' A nonzero result from Update means failure. The SDK error is shown and the whole
            ' transaction is rolled back.
            vErr = oServiceContract.Update()
            If vErr <> 0 Then

                SBOcomp.GetLastError(lErrCode, sErr)
                SetStatusBarMessage("LocaOne : Impossible de rompre le contrat de service de location ! Err#" & lErrCode.ToString & ":" & sErr, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                AddLog(frmAssistantRuptureContrat_MethodeName & "Rollback effectué", Enumerations.Notifytype.Trace)
                Exit Sub
            Else
                AddLog(frmAssistantRuptureContrat_MethodeName & "Mise à jour terminé du contrat effectuée", Enumerations.Notifytype.Info)
            End If

            '******
            'Passage à zéro de la facturation du contrat
            '******
            oRecordset.DoQuery("Select U_NumDevis from [@IXVINOR_CONTRATSERVICE] where Code='" & strContrat & "'")
            If oRecordset.EoF = False Then
                oAnnul.AncienDevis = oRecordset.Fields.Item(0).Value.ToString
                frmDevis.CloseDevis(oRecordset.Fields.Item(0).Value.ToString)
            End If

            ' Label for the event rows: empty for a normal termination, "Rupture anticipée" when
            ' AntRupt is "Y", plus " avec pénalités" when WithPen is also "Y".
            Dim strtemp As String = ""
            If oForm.DataSources.UserDataSources.Item("AntRupt").ValueEx = "Y" Then
                strtemp = "Rupture anticipée"
                If oForm.DataSources.UserDataSources.Item("WithPen").ValueEx = "Y" Then
                    strtemp &= " avec pénalités"
                End If
            End If

            ' Loops over the collected equipment card IDs. Each item converts into the Integer
            ' idIns.
            For Each idIns In strIdIns
                ' The previous U_MARCHE and U_IXVINOR_MotifPrl values are stored in the undo
                ' object keyed by card before both fields are cleared. A card with no OINS row is
                ' left alone but still gets an event.
                oRecordset2.DoQuery("Select U_IXVINOR_MotifPrl, U_MARCHE from OINS where insid = " & idIns.ToString)
                If oRecordset2.EoF = False Then
                    oAnnul.LastMarche().add(idIns, oRecordset2.Fields.Item(1).Value.ToString)
                    oAnnul.LastMotifPrl().add(idIns, oRecordset2.Fields.Item(0).Value.ToString)
                    oRecordset2.DoQuery("Update OINS set  U_MARCHE = NULL , U_IXVINOR_MotifPrl = '' where insid = " & idIns.ToString)
                End If


                AddLog(frmAssistantRuptureContrat_MethodeName & "Création d'un enregistrement dans IXVINOR_LOCAONE_EVTFE pour la FE " & idIns.ToString, Enumerations.Notifytype.Message)
                ' The next key is computed inside the INSERT as max(code)+1, and the same value
                ' goes into both code and name. With a highest code of "41" the new row gets "42".
                ' On an empty table, coalesce yields '0'.
                sSQL = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) " & _
                        "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & idIns.ToString & ", "
                sSQL = sSQL & "'" & StrClean(cardName) & "', "
                ' U_Date and U_Heure record when the operation was entered: at 14:05 the time is
                ' stored as "1405". U_Date1 holds the operation date chosen on the form.
                sSQL = sSQL & "'" & Format(Date.Now(), "yyyyMMdd") & "',"
                sSQL = sSQL & "'" & Format(Date.Now(), "HHmm") & "',"
                sSQL = sSQL & "5,"
                sSQL = sSQL & "'" & Format(CType(oForm.DataSources.UserDataSources.Item("Date").Value, DateTime), "yyyyMMdd") & "',"
                ' Libelle1 holds the contract ID, Libelle2 the comment, Libelle3 the termination
                ' label and Libelle4 the early-termination comment. Free text goes through
                ' StrClean before being embedded in the SQL.
                sSQL = sSQL & "'" & StrClean(strContrat.ToString) & "',"
                sSQL = sSQL & "'" & StrClean(oForm.DataSources.UserDataSources.Item("Commentair").Value.ToString) & "',"
                sSQL = sSQL & "'" & StrClean(strtemp) & "',"
                sSQL = sSQL & "'" & StrClean(oForm.DataSources.UserDataSources.Item("AntComm").Value.ToString) & "',"
                sSQL = sSQL & "'" & StrClean(SBOcomp.UserName) & "',"
                sSQL = sSQL & "'" & StrClean(My.Computer.Name) & "',"
                sSQL = sSQL & strContrat.ToString
                sSQL = sSQL & " FROM [@IXVINOR_LOCAONE_EVTFE]"
                SBOTools.AddLog(frmAssistantRuptureContrat_MethodeName & sSQL, Enumerations.Notifytype.Debug)
                oRecordset2.DoQuery(sSQL)
                ' Called once per inserted card event, right after its insert.
                oAnnul.AddLastEvtFE()
            Next
            AddLog(frmAssistantRuptureContrat_MethodeName & "Création d'un enregistrement dans IXVINOR_LOCAONE_EVTCS pour le CS " & strContrat.ToString, Enumerations.Notifytype.Message)
            ' Contract-level event with the same key scheme and nature 5. Here Libelle1 holds the
            ' comment and Libelle2 is left empty, so the columns shift compared with the card
            ' events.
            sSQL = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " & _
                    "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & strContrat & ", "
            sSQL = sSQL & "'" & StrClean(oServiceContract.CustomerCode) & "', "
            sSQL = sSQL & "'" & Format(Date.Now(), "yyyyMMdd") & "',"
            sSQL = sSQL & "'" & Format(Date.Now(), "HHmm") & "',"
            sSQL = sSQL & "5,"
            sSQL = sSQL & "'" & Format(CType(oForm.DataSources.UserDataSources.Item("Date").Value, DateTime), "yyyyMMdd") & "',"
            sSQL = sSQL & "'" & StrClean(oForm.DataSources.UserDataSources.Item("Commentair").Value.ToString) & "',"
            sSQL = sSQL & "'',"
            sSQL = sSQL & "'" & StrClean(strtemp) & "',"
            sSQL = sSQL & "'" & StrClean(oForm.DataSources.UserDataSources.Item("AntComm").Value.ToString) & "',"
            sSQL = sSQL & "'" & StrClean(SBOcomp.UserName) & "',"
            sSQL = sSQL & "'" & StrClean(My.Computer.Name) & "'"
            sSQL = sSQL & " FROM [@IXVINOR_LOCAONE_EVTCS]"

            SBOTools.AddLog(frmAssistantRuptureContrat_MethodeName & sSQL, Enumerations.Notifytype.Debug)
            oRecordset2.DoQuery(sSQL)
            oAnnul.AddLastEvtCS()
            ' Resets the document-selection form's parameters before the undo record is saved and
            ' the operation number assigned.
            frmSelectionModeleContrat.ResetParam()
            ' Save returns the operation number. It is kept in the module field and passed to
            ' UpdateActivity before the commit.
            frmAssistantRuptureContrat_NumOp = oAnnul.Save()

            UpdateActivity(pFormUID, frmAssistantRuptureContrat_NumOp)
            ' Commits all changes. Everything after this point runs outside the transaction, so
            ' later failures no longer undo the termination.
            EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

            AddLog(frmAssistantRuptureContrat_MethodeName & "Proposition d'édition de document", Enumerations.Notifytype.Info)
            ' MessageBox returns the 1-based index of the button, so 1 means "Oui".
            If SBOapp.MessageBox("Voulez-vous générer le document """ & "Rupture de Contrat" & """?", 1, "Oui", "Non") = 1 Then
                AddLog(frmAssistantRuptureContrat_MethodeName & "Edition du document de rupture de contrat", Enumerations.Notifytype.Message)
                ' Prepares the template-selection form to produce an amendment with the "Av_Ruptu"
                ' prefix. It is tied to the whole contract (no equipment card) and to this
                ' operation number.
                frmSelectionModeleContrat.CardCode = cardName
                frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                frmSelectionModeleContrat.PrefixDoc = "Av_" & "Ruptu"
                frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                frmSelectionModeleContrat.insID = Nothing
                frmSelectionModeleContrat.ContractID = CType(strContrat, Integer)
                frmSelectionModeleContrat.Operation = oAnnul.NumOperation()
                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
            End If

            '******
            'Proposition d'edition d'une facture
            '******
            AddLog(frmAssistantRuptureContrat_MethodeName & "Proposition d'édition de Facture", Enumerations.Notifytype.Info)
            If SBOapp.MessageBox("Voulez vous créer une facture de pénalité pour cette rupture?", 1, "Oui", "Non") = 1 Then
                AddLog(frmAssistantRuptureContrat_MethodeName & "Edition de la facture de pénalité", Enumerations.Notifytype.Message)

                Dim oFactureForm As SAPbouiCOM.Form

                ' Opens a new form of type 133 through menu 2053. WaitForm waits up to 3 for it to
                ' become active, and if it does not, the most recent form of type 133 is used
                ' instead.
                SBOApp.Menus.Item("2053").Activate() ' Menu "ventes"
                If WaitForm("133", True, 3) Then
                    AddLog("La form de la facture est bien la form active.", Enumerations.Notifytype.Info)

                    oFactureForm = SBOforms.ActiveForm()
                Else
                    AddLog("Malgrés l'attente de 3 secondes, la form de la facture n'est pas la form active -> On prend la dernière form de type 133 à la place.", Enumerations.Notifytype.Warning)

                    oFactureForm = SBOTools.GetLastFormByType("133")

                End If

                ' Item "4" receives cardName, which holds the customer code.
                CType(oFactureForm.Items.Item("4").Specific, SAPbouiCOM.EditText).Value = cardName
                'add du numéro de ContractID 
                CType(CType(SBOForms.GetFormByTypeAndCount(-133, oFactureForm.TypeCount).Items.Item("U_IXVINOR_ContractID").Specific, SAPbouiCOM.EditText), SAPbouiCOM.EditText).Value = strContrat

                '******
                'Ajout de la souche 
                oMatrix = oFactureForm.Items.Item("38").Specific
                ' The first row of matrix "38" gets the penalty item code from the U_ArtPen
                ' parameter.
                oEditText = oMatrix.Columns.Item("1").Cells.Item(1).Specific
                oEditText.Value = Trim(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_ArtPen").Value.ToString)

                ' The numbering series comes from U_SoucheE for the maintenance wizard and from
                ' U_Souche for any other form type. It is looked up in NNM1 and selected in combo
                ' "88" by its name.
                If oForm.TypeEx = "IXVINOR_FAssRUPTE" Then
                    oRecordset.DoQuery("Select seriesName FROM NNM1 Where Series=" & Trim(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_SoucheE").Value.ToString))
                Else
                    oRecordset.DoQuery("Select seriesName FROM NNM1 Where Series=" & Trim(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_Souche").Value.ToString))
                End If


                If oRecordset.EoF() = False Then
                    ' A failed series selection is swallowed, so the invoice stays open with its
                    ' default series.
                    Try
                        CType(oFactureForm.Items.Item("88").Specific, SAPbouiCOM.ComboBox).Select(oRecordset.Fields.Item("SeriesName").Value.ToString.Trim, SAPbouiCOM.BoSearchKey.psk_ByValue)
                    Catch
                    End Try
                End If
            End If
            AddLog(frmAssistantRuptureContrat_MethodeName & "Correction des appels de services", Enumerations.Notifytype.Message)
            ' Runs after the commit, so a failure is only reported and the termination itself
            ' stands.
            If CorrectServiceContractNextKey() = False Then
                SetStatusBarMessage("LocaOne : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                SBOapp.MessageBox("La rupture du contrat a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.")

            Else
                SetStatusBarMessage("LocaOne : Rupture du contrat effectué.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                SBOapp.MessageBox("Rupture du contrat effectué.")
            End If
            AddLog(frmAssistantRuptureContrat_MethodeName & "Fermeture de l'assistant", Enumerations.Notifytype.Message)
            oForm.Close()

        Catch ex As System.Exception
            SetStatusBarMessage("LocaOne : frmAssistantRuptureContrat_Validation : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            ' Rolls back only if a transaction is still open. After the commit, an error raised by
            ' the prompts or the invoice form leaves the termination in place.
            If (InTransaction) Then EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            AddLog(frmAssistantRuptureContrat_MethodeName & "Rollback effectué", Enumerations.Notifytype.Trace)

        End Try
    End Sub
End Module
