' Runs a single-screen assistant that moves selected equipment cards from one internal agency
' (depot) to another. Loading builds the form from an XML definition under a unique ID, fills the
' agency combos and the date, and loads the grid from frmAssistantTransfertDepot_ReqSql. ItemEvent
' routes grid clicks, the filter button and the next button. The next button asks for confirmation
' and then calls the validation step. Validation updates each card's agency inside one
' transaction, writes an event row per card and per linked contract, and records everything for
' undo before committing. After the commit it can open the amendment document assistant, then
' corrects the service contract next key and closes the form.
Option Explicit On

Imports System.Drawing
Imports LorriNo
Imports ObsaTix
Imports ObsaTix.Objets
''' <summary>
''' Interface de transfert à la suite d'un repositionnement de l'agence d'un dépot
''' </summary>
''' <remarks></remarks>
Friend Module frmAssistantTransfertDepot

#Region "Parametres aide utilisateur"
    ''' <summary>
    ''' One screen for this assistant, which matches the PaneLevel of 1 set at the end of the load.
    ''' </summary>
    Private Const frmAssistantTransfertDepot_NbEcran As Integer = 1

    ''' <summary>
    ''' Grid query for active equipment cards (Status 'A'), kept public so it can be reused; the
    ''' WHERE 1=1 prefix lets further conditions be appended with AND. Column order matters: index 0
    ''' (the card ID) is read by validation and Renseigne_tInfos, and index 3 (the serial number) is
    ''' read by the confirmation message.
    ''' </summary>
    Public frmAssistantTransfertDepot_ReqSql As String = "select distinct OINS.insID as 'FE', OINS.itemCode as 'Code Article', OINS.itemName as 'Description article', OINS.internalSN as 'Numero de série', OINS.manufSN as 'Num. série fabric.',instLction as 'Lieu d''installation', U_IXVINOR_AgenceInt as 'Agence Actuelle' FROM OINS WHERE 1=1 AND OINS.Status='A' "

#End Region

#Region "Chargement de l'interface"
    ''' <summary>
    ''' Incremented on each load, so every opened copy of the assistant gets a distinct UID, e.g.
    ''' IXVINOR_FAsTRF0 and then IXVINOR_FAsTRF1.
    ''' </summary>
    Private FormCount As Integer = 0

    ''' <summary>
    ''' Opens a new assistant window and fills its combos, date and grid; any failure is reported on
    ''' the status bar and does not propagate.
    ''' </summary>
    Public Sub frmAssistantTransfertDepot_Load()
        Dim oXmlDoc As New Xml.XmlDocument
        Dim FormUniqueID As String
        Dim oForm As SAPbouiCOM.Form

        Try
            ' The counter is read before it is incremented, so the first window opened is suffixed
            ' 0.
            FormUniqueID = "IXVINOR_FAsTRF" & FormCount.ToString()
            FormCount += 1

            'Recuperation des infos dans la grille de parametres  
            SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").GetByKey("1")

            'Chargement du formulaire 
            oXmlDoc.Load(AppPath & "frmAssTRFDep.srf")

            'Traduction du Formulaire 
            oXmlDoc.InnerXml = oXmlDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)

            'On affecte le nouvel UID au formulaire 
            oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUniqueID

            'Chargement du formulaire 
            SBOTools.FormXMLLoadSettings("LocaOne", oXmlDoc, True, False)
            SBOapp.LoadBatchActions(oXmlDoc.InnerXml)

            'Recuperation de la fenetre de l'assistant 
            oForm = SBOforms.Item(FormUniqueID)

            'Chargement des liste 
            SBOTools.UI.ComboBox.LoadValidValuesByXML(FormUniqueID, "cAgenceAct", "Select Code, Name from [@IXVINOR_AgencesInt]", False)
            ' Both combos get the same list of internal agencies, so the user picks the current
            ' agency and the target agency from the same codes.
            SBOTools.UI.ComboBox.LoadValidValuesByXML(FormUniqueID, "cAgenceNew", "Select Code, Name from [@IXVINOR_AgencesInt]", False)

            ' The transfer date defaults to today; validation later reads it back from both the
            ' tDateTrf edit text and the DateTRF data source.
            SBOTools.SetValDataSource(FormUniqueID, "DateTrf", SBOTools.Date2Str(Now()), True)

            ' The initial load passes no column, unlike a header click, which passes the clicked
            ' column.
            frmAssistantTransfertDepot_RefreshList(FormUniqueID, Nothing)

            'Affichage de l'interface 
            oForm.PaneLevel = 1

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfertDepot_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try

    End Sub
#End Region

#Region "Evenements utilisateur"
    ''' <summary>
    ''' Definie l'interaction avec l'utilisateur lors de la pression de la grille de selection 
    ''' </summary>
    ''' <param name="pFormUID">#Formulaire</param>
    ''' <param name="pEvent">Evenement</param>
    ''' <remarks></remarks>
    Public Sub frmAssistantTransfertDepot_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try

            ' The grid is fetched first because the button and info-box updates below apply to
            ' every click, including those on the row header.
            Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific

            If pEvent.ColUID <> "RowsHeader" Then
                ' Row -1 is a click on a column header, which reloads the list for that column;
                ' any other row click goes through the shared row selection helper.
                If pEvent.Row = -1 Then
                    frmAssistantTransfertDepot_RefreshList(pFormUID, pEvent.ColUID)
                Else
                    SBOTools.SelectGridRow(oGrid, pEvent)
                End If
            End If

            ' Enabling bSuivant only while at least one row is selected keeps the confirmation
            ' step from running on an empty selection.
            If oGrid.Rows.SelectedRows.Count > 0 Then
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
            Else
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If

            'Modif pour le CS
            CType(SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific, SAPbouiCOM.EditText).Value = Renseigne_tInfos(pFormUID)
            ' The info box is shown only when Renseigne_tInfos returned text, so it hides itself
            ' once no row is selected.
            SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = (CType(SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific, SAPbouiCOM.EditText).Value <> "")
            'Modif pour le CS"

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Declare les differents evenements ainsi que la maniere de les traiter
    ''' </summary>
    ''' <param name="pFormUID">#Formulaire</param>
    ''' <param name="pEvent">Evenement</param>
    ''' <param name="pBubbleEvent">Doit on initier un sous événement</param>
    ''' <remarks></remarks>
    Public Sub frmAssistantTransfertDepot_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        ' Only item presses and form close are handled; every other event passes through
        ' unchanged, and pBubbleEvent is never changed.
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "gSelection"
                        frmAssistantTransfertDepot_gSelection_ItemPressed(pFormUID, pEvent)
                    Case "bSuivant"
                        frmAssistantTransfertDepot_bSuivant_Click(pFormUID)
                    Case "bfiltrer"

                        'Modif pour le CS
                        frmAssistantTransfertDepot_RefreshList(pFormUID, Nothing)
                        'Modif pour le CS"
                End Select
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Persists the window layout under the LocaOne key when the assistant closes.
                SBOTools.FormSaveSettings("LocaOne", pFormUID, True, False)
        End Select
    End Sub

#End Region

#Region "Manipulation de l'interface"

    ''' <summary>
    ''' Builds a confirmation message listing the serial number of each selected row and starts
    ''' validation only if the user answers Oui.
    ''' </summary>
    Public Sub frmAssistantTransfertDepot_bSuivant_Click(ByVal pFormUID As String)
        ' Enables bPrecedent before asking for confirmation, so it stays enabled even when the
        ' user answers Non.
        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True
        Dim i As Integer
        Dim strMsgConfirmation As String = "Confirmez-vous le transfert du numéro de série "

        Dim oGrid As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
        Dim SelectedRows As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows
        Dim nbSelectedRows As Integer = SelectedRows.Count
        i = 0

        While i < nbSelectedRows

            ' Column 3 of the grid data table is the serial number column of the query, e.g. two
            ' rows give "... série A1, B2, ".
            strMsgConfirmation &= oGrid.DataTable.GetValue(3, SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString & ", "
            i += 1
        End While

        ' Cuts off the trailing ", " left by the loop and appends the question mark, so the
        ' message ends "... A1, B2 ?".
        strMsgConfirmation = strMsgConfirmation.Substring(0, strMsgConfirmation.Length - 2) & " ?"
        ' MessageBox returns the 1-based index of the button pressed, so 1 means Oui.
        i = SBOapp.MessageBox(strMsgConfirmation, 1, "Oui", "Non")
        If i = 1 Then frmAssistantTransfertDepot_Validation(pFormUID)

    End Sub

    ''' <summary>
    ''' Performs the transfer: it checks the inputs, then updates each selected card's agency and
    ''' logs events inside one transaction, registers the undo data and commits.
    ''' </summary>
    Public Sub frmAssistantTransfertDepot_Validation(ByVal pFormUID As String)

        Try
            Dim oSCTR As SAPbobsCOM.ServiceContracts
            Dim oFE As SAPbobsCOM.CustomerEquipmentCards
            Dim lRetCode, lErrCode As Integer
            Dim newAgence, NewEtat As String
            Dim strReq As String = ""
            Dim retCode As Integer
            Dim strErrMsg As String = ""
            Dim oForm As SAPbouiCOM.Form
            Dim oItems As SAPbouiCOM.Items
            Dim strActionLog As String = ""

            'Objet de gestion de l'annulation du transfert
            Dim oAnnulTransfertDepot As New clsAnnulTransfertDepot

            'Recordset temporaire
            Dim TmpRecordset As SAPbobsCOM.Recordset
            'Recordset des éléments à traiter
            Dim RecEquipements As SAPbobsCOM.Recordset
            'Recordset de log
            Dim logRecordset As SAPbobsCOM.Recordset
            ' recuperation objet grille
            Dim oGrid As SAPbouiCOM.Grid

            'recuperation des infos du srf
            oForm = SBOforms.Item(pFormUID)
            oItems = oForm.Items
            oGrid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific

            Dim SelectedRows As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows

            SBOTools.AddLog("frmAssistantTransfertDepot_Validation : Début", BoLogType.Validation)

            ' Both required inputs are checked before any recordset or transaction is created, so
            ' an early exit leaves nothing to roll back.
            If SBOTools.GetValEditText(pFormUID, "tDateTrf") = "" Then
                SBOTools.AddLog("frmAssistantTransfertDepot_Validation : Date non valide", BoLogType.Validation)
                SBOapp.MessageBox("Veuillez renseigner la date du transfert", 1, "Ok")
                Exit Sub
            End If

            newAgence = SBOTools.GetValDataSource(pFormUID, "AgenceNew", True)

            If newAgence = "" Then
                SBOTools.AddLog("frmAssistantTransfertDepot_Validation : Nouvelle agence non définis", BoLogType.Validation)
                SBOapp.MessageBox("Veuillez renseigner la nouvelle agence", 1, "Ok")
                Exit Sub
            End If

            'Création des recordset
            TmpRecordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            logRecordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oFE = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            ' The service contract object is created here but not used further down this method.
            oSCTR = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

            ' debut de transaction
            SBOTools.StartTransaction()

            frmSelectionModeleContrat.ResetParam()
            ' Sized one past the selection count, but only element 0 is written, once per card, so
            ' it holds the last card processed when the loop ends.
            ReDim frmSelectionModeleContrat.insID(0 To SelectedRows.Count)

            Dim curOperationMas As Integer = 0

            For i As Integer = 0 To SelectedRows.Count - 1

                'Id de la fiche equipement
                Dim currLigne As String
                ' GetDataTableRowIndex maps the visual row to its data table row, so a sorted grid
                ' still yields the right card ID from column 0.
                currLigne = oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)))


                'Ajout dans l'objet de gestion de l'annulation
                oAnnulTransfertDepot.AddElements(currLigne, clsAnnulation.enTypeElement.FicheEquipement)

                'Ajout du numéro d'équipement driver
                frmSelectionModeleContrat.insID(0) = Integer.Parse(currLigne)

                ' Any service call on a card stops the whole transfer, and the rollback also
                ' undoes the cards already updated in earlier iterations.
                If checkServicesCallsOnFE(currLigne.ToString) Then
                    If SBOTools.InTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, BoLogType.Validation, False, "Opération annulée")
                    SBOTools.AddLog("frmAssistantTransfertDepot_Validation : Validation impossible, un appel de service existe sur ce contrat", BoLogType.Validation)
                    SBOapp.MessageBox("Validation impossible, un appel de service existe sur cette la FE n°" & currLigne, 1, "Ok")
                    Exit Sub
                End If

                ' traitement de la FE
                SBOTools.AddLog("frmAssistantTransfertDepot_Validation : Traitement de la FE ", BoLogType.Validation_sub)
                oFE.GetByKey(CInt(currLigne))
                ' The previous agency is captured before it is overwritten; it becomes Libelle1 in
                ' both event tables.
                Dim oldAgence As String = oFE.UserFields.Fields.Item("U_IXVINOR_AgenceInt").Value

                'sauvegarde des infos de la FE
                oAnnulTransfertDepot.SaveInfoFE(CInt(currLigne), oFE)

                oFE.UserFields.Fields.Item("U_IXVINOR_AgenceInt").Value = newAgence
                ' The SDK returns 0 on success; any other value is followed by GetLastError for
                ' the code and text shown to the user.
                lRetCode = oFE.Update()

                If lRetCode <> 0 Then
                    SBOcomp.GetLastError(lErrCode, strErrMsg)
                    SBOTools.SetStatusBarMessage("LocaOne : Impossible de transferer la fiche equipement n°" & currLigne & " : Err#" & lErrCode.ToString & ":" & strErrMsg, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, BoLogType.Validation, False, "Opération annulée")
                    SBOTools.AddLog("frmAssistantTransfertDepot_Validation : RollBack effectué", BoLogType.Validation)
                    Exit Sub
                Else
                    SBOTools.AddLog("frmAssistantTransfertDepot_Validation : Traitement de la FE " & currLigne.ToString & " : Transfert vers le dépot " & newAgence & " réussi", BoLogType.Validation_info)
                End If

                'Verification de la presence d'un contrat de location actif sur la FE
                TmpRecordset.DoQuery("Select 1 From CTR1 INNER JOIN OCTR on OCTR.ContractID=CTR1.ContractID where CTR1.InsID = '" & currLigne.ToString & "' and OCTR.SrvcType ='R' and OCTR.Status ='F'")

                'Mise à jour de l'état
                NewEtat = IIf(TmpRecordset.EoF = True, "Matériel en parc", "Matériel gelé")

                'Création de l'évènement dans le journal des événement de FE
                strReq = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) " _
                & "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & currLigne.ToString & ", "
                ' Text values go through StrClean before being embedded in the quoted SQL
                ' literals.
                strReq &= "'" & StrClean(oFE.CustomerCode) & "', "
                strReq &= "'" & Format(Date.Now, "yyyyMMdd") & "',"
                strReq &= "'" & Format(Date.Now, "HHmm") & "',"
                strReq &= "14" & ","
                ' The date is taken as displayed in the edit text, with quotes doubled so it stays
                ' inside the SQL literal.
                strReq &= "'" & SBOTools.GetValEditText(pFormUID, "tDateTrf").Replace("'", "''") & "',"
                strReq &= "'" & StrClean(oldAgence) & "',"
                strReq &= "'" & StrClean(newAgence) & "',"
                strReq &= "'" & NewEtat & "',"
                strReq &= "'',"
                strReq &= "'" & StrClean(SBOcomp.UserName) & "',"
                strReq &= "'" & StrClean(My.Computer.Name) & "',"
                ' Stores the contract ID of a rental contract linked to the card whatever its
                ' status, as returned by GetSelect, so the FE event is tied to that contract.
                strReq &= "'" & SBOTools.GetSelect("SELECT CTR1.ContractID FROM CTR1 INNER JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE CTR1.InsID = " & currLigne.ToString & " AND OCTR.SrvcType ='R'") & "' "
                ' The key comes from MAX(code)+1 over the table itself, or 0 when the table is
                ' empty; for example, existing codes 0 to 41 give 42 for both code and name.
                strReq &= " FROM [@IXVINOR_LOCAONE_EVTFE]"

                SBOTools.AddLog("frmAssistantTransfertDepot_Validation : " & strReq, BoLogType.Validation_sq)
                logRecordset.DoQuery(strReq)

                'Marquage du dernier évènement de FE
                oAnnulTransfertDepot.AddLastEvtFE()

                ' Every contract linked to the card gets its own event, whatever its type or
                ' status, unlike the rental-only checks above.
                TmpRecordset.DoQuery("Select ContractId From CTR1 where InsID = '" & currLigne.ToString & "' ")

                While TmpRecordset.EoF = False
                    SBOTools.AddLog("frmAssistantTransfert_DoValidationCS : Création d'un événement dans IXVINOR_LOCAONE_EVTCS", BoLogType.Validation_sub)

                    strReq = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " _
                    & "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & TmpRecordset.Fields.Item(0).Value.ToString & ", "
                    strReq &= "'" & StrClean(oFE.CustomerCode) & "', "
                    strReq &= "'" & Format(Date.Now, "yyyyMMdd") & "',"
                    strReq &= "'" & Format(Date.Now, "HHmm") & "',"
                    strReq &= "14" & ","
                    ' This table gets the date from the DateTRF data source formatted as yyyyMMdd,
                    ' whereas the FE event stored the edit text as shown.
                    strReq &= "'" & Format(CType(oForm.DataSources.UserDataSources.Item("DateTRF").Value, Date), "yyyyMMdd") & "',"
                    strReq &= "'" & StrClean(oldAgence) & "',"
                    strReq &= "'" & StrClean(newAgence) & "',"
                    strReq &= "'" & NewEtat & "',"
                    strReq &= "'',"
                    strReq &= "'" & StrClean(SBOcomp.UserName) & "',"
                    strReq &= "'" & StrClean(My.Computer.Name) & "'"
                    strReq &= " FROM [@IXVINOR_LOCAONE_EVTCS]"


                    SBOTools.AddLog("frmAssistantTransfertDepot_Validation : " & strReq, BoLogType.Validation_sq)
                    logRecordset.DoQuery(strReq)
                    ' Each contract event is recorded for undo right after its insert, before
                    ' moving to the next contract row.
                    oAnnulTransfertDepot.AddLastEvtCS()
                    TmpRecordset.MoveNext()

                End While

            Next

            SBOTools.AddLog("frmAssistantTransfertDepot_Validation : Proposition d'edition du document ", BoLogType.Validation_info)

            'Enregistrement dans le référentiel
            Dim currOperation As String = oAnnulTransfertDepot.Save()

            ' Committed before the document prompt, so the document step and the key correction
            ' below run after the transfer is already final.
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, BoLogType.Validation, False, "Opération annulée")

            If SBOapp.MessageBox("Voulez-vous générer le document ""Transfert de dépôt""?", 1, "Oui", "Non") = 1 Then
                SBOTools.AddLog("frmAssistantTransfertDepot_Validation : Edition du document ", BoLogType.Validation_sub)
                ' The document assistant receives the operation number of this transfer and the
                ' amendment settings before it is loaded.
                frmSelectionModeleContrat.Operation = oAnnulTransfertDepot.NumOperation
                frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                frmSelectionModeleContrat.PrefixDoc = "Av_TrfDepot"
                frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"

                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
            Else
                SBOTools.AddLog("frmAssistantTransfertDepot_Validation : Pas d'édition du document", BoLogType.Validation_info)
            End If

            SBOTools.AddLog("frmAssistantTransfertDepot_Validation : Corrige le prochain numéro de contrat de service", BoLogType.Validation_info)
            ' Runs after the commit, so a failure here is only reported; the message tells the
            ' user that the transfer itself has already been applied.
            If SBOTools.CorrectServiceContractNextKey() = False Then
                SBOTools.SetStatusBarMessage("LocaOne : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                SBOapp.MessageBox("Le transfert de dépot a été effectué, mais la correction des appels de service a échouée. Merci de contacter votre support.", 1, "Ok")
            Else
                SBOTools.SetStatusBarMessage("LocaOne : Transfert effectué.", SAPbouiCOM.BoMessageTime.bmt_Medium, False)
                SBOapp.MessageBox("Transfert effectué.", 1, "Ok")
            End If

            SBOTools.AddLog("frmAssistantTransfertDepot_Validation : Fermeture de la fenêtre de l'assistant", BoLogType.Validation_info)
            ' The form closes only after a completed run; the early exits above leave it open so
            ' the user can correct the input.
            oForm.Close()

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfertDepot_Validation : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            ' Rolls back only when a transaction is still open, which covers failures that occur
            ' between StartTransaction and the commit.
            If SBOTools.InTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, BoLogType.Validation, False, "Opération annulée")
            SBOTools.AddLog("frmAssistantTransfertDepot_Validation : RollBack effectué", BoLogType.Validation)
        End Try

    End Sub

    ''' <summary>
    ''' Returns one GetInfosFE line per selected card, joined with CR LF, or an empty string when
    ''' nothing is selected.
    ''' </summary>
    Public Function Renseigne_tInfos(ByVal pFormUID As String) As String
        Dim i As Integer
        Dim nbSelectedRows As Integer
        Dim strInfos As String

        Dim oGrid As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
        Dim SelectedRows As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows
        nbSelectedRows = SelectedRows.Count
        i = 0
        strInfos = ""

        Try

            While i < nbSelectedRows

                ' The separator is added only between entries, so a single card produces no line
                ' break.
                If strInfos <> String.Empty Then strInfos &= Chr(13) & Chr(10)

                ' Reads the card ID from column 0 of the data table and passes it to GetInfosFE as
                ' an integer.
                strInfos &= GetInfosFE(CInt(oGrid.DataTable.GetValue(0, SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))))
                i += 1
            End While

            Return strInfos

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : Renseigne_tInfos : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            ' On error, the text built before the failure is still returned, so the info box shows
            ' the cards processed so far.
            Return strInfos
        End Try

    End Function

#End Region

End Module
