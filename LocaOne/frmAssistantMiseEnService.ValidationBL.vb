' Runs the final validation step of the service-start wizard when the grid lists delivery notes,
' and turns the selected notes into one approved rental service contract. The routine first stops
' for the spot and maintenance wizard types and when the wizard key is missing. It then checks
' that every selected note carries the same partner channel and that the form input is complete.
' After that, one DI transaction generates and updates the template quote, updates the equipment
' cards and their warranties, adds the contract, writes event rows, re-applies the end dates,
' flags the notes, adds the contract extension row and commits. After the commit it offers
' printing and corrects the next contract key. Every element it creates or changes is recorded on
' the cancellation object so the whole operation can be undone later.
Imports LorriNo
Imports LorriNo.SBOTools
Imports ObsaTix
Partial Module frmAssistantMiseEnService


#Region "SBO Functions"

    ''' <summary>
    ''' pFormUID must identify an open wizard form. The routine also reads module-level wizard state
    ''' set by earlier steps: the wizard key, the customer code, and the template quote's DocEntry,
    ''' DocNum and payment method. It returns nothing; the outcome is reported through the status
    ''' bar, message boxes and the log.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_ValidationBL(ByVal pFormUID As String)

        Dim oDocBL As SAPbobsCOM.Documents
        Dim cIsPonctuelle As Boolean
        Dim oInit As SAPbobsCOM.ServiceContracts
        Dim i, j As Integer
        Dim sSQL As String = ""
        Dim lRetCode, lErrCode As Integer
        Dim sErrMsg As String = ""
        ' Holds the key string returned by GetNewObjectKey after the contract is added. It is
        ' reused as the contract ID in GetByKey calls, in the event INSERT statements and as the
        ' Code and Name of the extension row.
        Dim lngNewCrDocEntry As String
        Dim oNewCrDoc As SAPbobsCOM.CustomerEquipmentCards
        Dim oForm As SAPbouiCOM.Form
        Dim oItems As SAPbouiCOM.Items
        Dim tUTable As SAPbobsCOM.UserTable
        Dim cTxt As String = ""
        Dim oGrid As SAPbouiCOM.Grid
        ' Starts with an upper bound of -1, so the array exists before being resized. It is
        ' resized once the equipment cards are known, and is later handed to the print selection
        ' form.
        Dim aInsID(-1) As Integer
        ' Accumulates the delivery notes, the template quote, the equipment cards, the contract
        ' and the event rows. Save persists them as one operation and returns its number, which is
        ' what allows a later cancellation.
        Dim _oClsAnnulation As clsAnnulMiseEnServiceLD_BL
        Dim _oRs As SAPbobsCOM.Recordset, _oRsBis As SAPbobsCOM.Recordset
        Dim _sAgence As String
        Dim _oDocCorrection As SAPbobsCOM.Documents

        ' Creation Waiter
        Dim oWaiter As New IXVINOR_Waiter.clsWaiter

        ' The cancellation object is created before any check, so every exit path below can rely
        ' on it.
        _oClsAnnulation = New clsAnnulMiseEnServiceLD_BL()

        'Récupération du formulaire
        oForm = SBOforms.Item(pFormUID)

        'On affecte les items présents sur le formulaire à notre variable
        oItems = oForm.Items

        'Récupération de la grille
        oGrid = oItems.Item("gSelection").Specific

        Dim CodeGlobalCanalPartenaire As String = ""

        ' Only the long-duration wizard goes on from here. The spot and maintenance types stop
        ' before the waiter is shown. Any other TypeEx value matches no Case and continues without
        ' a log line.
        Select Case oForm.TypeEx

            Case "IXVINOR_FAssMESP"

                SBOtools.SetStatusBarMessage("Il n'est pas prévu de faire une mise en service ponctuelle depuis un BL.", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Exit Sub

            Case "IXVINOR_FAssMES"

                SBOtools.AddLog("MiseEnService_ValidationBL : Debut (Longue durée)", BasicLib.Constants.TRACE.LOG_WARNING)

            Case "IXVINOR_FAssMESE"

                SBOtools.SetStatusBarMessage("Il n'est pas prévu de faire une mise en service de contrat d'entretien depuis un BL.", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Exit Sub

        End Select

        ' This check runs before the waiter is shown, so this exit has no waiter to close.
        If frmAssistantMiseEnService_Key Is Nothing Then

            AddLog("MiseEnService_ValidationBL : frmAssistantMiseEnService_Key Is Nothing : validation annulée", BasicLib.Constants.TRACE.LOG_ERR)

            SBOapp.MessageBox("Une erreur est survenue, veuillez relancer l'assistant", 1, "Ok", "", "")

            Exit Sub

        End If

        ' Lancement du waiter
        oWaiter.Show("Traitement en cours..." & vbCrLf & "Merci de bien vouloir patienter...", "CC")

        ' A selection type of "L" means the grid rows are delivery notes whose DocEntry sits in
        ' column 0. Other types skip this check and later reach the branch that rolls back and
        ' says the case is not handled.
        If CType(oItems.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value = "L" Then

            AddLog("MiseEnService_ValidationBL : Vérification du canal partenaire", BasicLib.Constants.TRACE.LOG_DETAILS)

            oDocBL = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDeliveryNotes)

            ' Item(i, ot_RowOrder) returns the grid row index of the i-th selected row. Here i
            ' counts selected rows in grid order, not grid rows.
            For i = 0 To oGrid.Rows.SelectedRows.Count() - 1

                Dim iIndex As String
                iIndex = oGrid.DataTable.GetValue(0, oGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString
                ' Each note is recorded on the cancellation object as it is read. The same
                ' DocEntry values are read again later to build the SQL filters and to flag the
                ' notes.
                _oClsAnnulation.ColBLs.Add(iIndex)

                oDocBL.GetByKey(iIndex)

                'Verification de la présence du canal partenaire dans le bl
                If oDocBL.BPChannelCode = "" Then

                    AddLog("MiseEnService_ValidationBL : Le BL n°" & oDocBL.DocNum.ToString & " n'a pas de canal partenaire renseigné", BasicLib.Constants.TRACE.LOG_DETAILS)
                    oWaiter.Close()
                    SBOapp.MessageBox("Echec de la mise en service : Le BL n°" & oDocBL.DocNum.ToString & " n'a pas de canal partenaire renseigné", 1, "Ok", "", "")
                    Exit Sub

                End If

                ' The first note's channel becomes the reference, and every later note must match
                ' it. For example, channels C1, C1, C2 pass the first two notes and stop on the
                ' third, with no transaction started yet.
                If CodeGlobalCanalPartenaire = "" Then
                    CodeGlobalCanalPartenaire = oDocBL.BPChannelCode
                Else
                    If Not CodeGlobalCanalPartenaire = oDocBL.BPChannelCode Then
                        AddLog("MiseEnService_ValidationBL : Les canaux partenaires des BL sélectionnés sont différents", BasicLib.Constants.TRACE.LOG_DETAILS)
                        oWaiter.Close()
                        SBOapp.MessageBox("Echec de la mise en service : Les canaux partenaires des BL sélectionnés sont différents", 1, "Ok", "", "")
                        Exit Sub
                    End If
                End If

            Next

        End If

        'Vérification des informations obligatoires
        AddLog("MiseEnService_ValidationBL : Vérification de la saisie", BasicLib.Constants.TRACE.LOG_DETAILS)
        ' An empty result means every required input is valid. Otherwise the result is the label
        ' of the first faulty field, tagged "(Err)" when the value is invalid rather than missing.
        ' The Else branch at the end turns it into a message.
        cTxt = frmAssistantMiseEnService_CheckSaisie(pFormUID)
        If cTxt = String.Empty Then

            ' Everything up to the commit runs inside one DI transaction. Each failure path rolls
            ' back, closes the waiter and leaves. The Catch ends the transaction only if one is
            ' still open.
            Try

                ' Demarrage de la transaction
                StartTransaction()

                _oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                _oRsBis = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oNewCrDoc = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
                oInit = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

                'Récupération de l'agence
                If Not cIsPonctuelle Then

                    ' Generating the template quote is the first write in the transaction. It also
                    ' sets the template DocEntry read just below, and a failure rolls back before
                    ' anything else is written.
                    If Not frmAssistantMiseEnService_GenereDevisModele(pFormUID) Then

                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, BasicLib.Constants.TRACE.LOG_WARNING, False, "Opération annulée")
                        oWaiter.Close()
                        Exit Sub

                    Else

                        'Mise à jour du devis modèle pour renseigner son numéro de contrat
                        AddLog("MiseEnService_ValidationBL (Longue durée) : Mise à jour du devis modèle (DocEntry=" & frmAssistantMiseEnService_DevisModele_DocEntry.ToString & ")", BasicLib.Constants.TRACE.LOG_DETAILS)
                        ' Reads the quote back to get its ship-to code. That code becomes the
                        ' agency passed to ModifFEetGarantie for every equipment card.
                        _oRs.DoQuery("select OQUT.DocEntry as 'docEntry', OQUT.shipToCode as 'agence' from OQUT where DocEntry=" & frmAssistantMiseEnService_DevisModele_DocEntry.ToString)
                        If Not _oRs.EoF Then

                            _oDocCorrection = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
                            If _oDocCorrection.GetByKey(_oRs.Fields.Item("DocEntry").Value.ToString) Then

                                ' The quote's current site value is saved on the cancellation
                                ' object before it is overwritten with the wizard's name field, so
                                ' a cancellation can put it back.
                                _oClsAnnulation.DevisModele = _oRs.Fields.Item("DocEntry").Value.ToString
                                _oClsAnnulation.Chantier = _oDocCorrection.UserFields.Fields.Item("U_IXVINOR_Chantier").Value

                                _oDocCorrection.UserFields.Fields.Item("U_IXVINOR_Chantier").Value = CType(oItems.Item("tNom").Specific, SAPbouiCOM.EditText).Value.ToString
                                ' Both quote dates are reset to the current date as part of this
                                ' same update.
                                _oDocCorrection.DocDate = Now()
                                _oDocCorrection.DocDueDate = Now()

                                If _oDocCorrection.Update() = 0 Then
                                    AddLog("MiseEnService_ValidationBL (Longue durée) : Mise à jour du devis modèle effectuée", BasicLib.Constants.TRACE.LOG_DETAILS)
                                Else
                                    SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_ValidationBL : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, BasicLib.Constants.TRACE.LOG_WARNING, False, "Opération annulée")
                                    oWaiter.Close()
                                    Exit Sub
                                End If

                            Else

                                SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_ValidationBL : Impossible de modifier le devis modèles : Devis inaccessible", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, BasicLib.Constants.TRACE.LOG_WARNING, False, "Opération annulée")
                                AddLog("frmAssistantMiseEnService_ValidationBL : RollBack effectué", BasicLib.Constants.TRACE.LOG_WARNING)
                                oWaiter.Close()
                                Exit Sub

                            End If

                            ' The agency stays Nothing when the ship-to code is empty or the quote
                            ' row is not found. The spot branch uses an empty string instead.
                            If _oRs.Fields.Item("agence").Value.ToString <> "" Then
                                _sAgence = _oRs.Fields.Item("agence").Value.ToString
                            Else
                                _sAgence = Nothing
                            End If

                        Else
                            _sAgence = Nothing
                        End If

                    End If

                Else

                    'Pas d'agence en cas de mise en service ponctuelle
                    _sAgence = ""

                End If

                ' Only a delivery-note selection is processed. The final Else rolls back the
                ' transaction, which so far holds the template quote work, and tells the user.
                If CType(oItems.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value = "L" Then

                    AddLog("MiseEnService_ValidationBL : Mise à jour de la FE et du contrat de garantie ", BasicLib.Constants.TRACE.LOG_DETAILS)

                    ' Selects the equipment cards whose item code and internal serial match a
                    ' serial delivered by one of the selected notes; base type 15 is the delivery
                    ' note object. Only item groups whose names start with A, IMO or OCC are kept.
                    ' The pair is compared as one string joined with '@*@': item X1 with serial S9
                    ' becomes X1@*@S9.
                    sSQL = "SELECT insID, internalSN FROM OINS WHERE (ItemCode+'@*@'+internalSN) IN (SELECT SRI1.ItemCode+'@*@'+OSRI.IntrSerial FROM SRI1 INNER JOIN OSRI ON OSRI.ItemCode=SRI1.ItemCode AND OSRI.SysSerial=SRI1.SysSerial INNER JOIN OITM ON OITM.ItemCode=SRI1.ItemCode INNER JOIN OITB ON OITB.ItmsGrpCod=OITM.ItmsGrpCod WHERE (SRI1.BaseType = 15) AND (OITB.ItmsGrpNam LIKE 'A%' OR OITB.ItmsGrpNam LIKE 'IMO%' OR OITB.ItmsGrpNam LIKE 'OCC%') AND SRI1.BaseEntry in ("

                    For i = 0 To oGrid.Rows.SelectedRows.Count() - 1
                        sSQL = sSQL & CInt(oGrid.DataTable.GetValue(0, CType(oForm.Items.Item("gSelection").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString & ","
                    Next
                    ' Drops the trailing comma and closes both the IN list and the subquery.
                    ' Selected notes 12 and 15 give "... BaseEntry in (12,15))".
                    sSQL = sSQL.Substring(0, sSQL.Length - 1) & "))"

                    AddLog(sSQL, BasicLib.Constants.TRACE.LOG_CLAUSE)

                    _oRs.DoQuery(sSQL)

                    ' Each matching card and its warranty are updated in turn. The first failure
                    ' rolls back everything, including the template quote update.
                    Do While Not _oRs.EoF

                        If Not ModifFEetGarantie(pFormUID, _oRs.Fields.Item("insID").Value, _sAgence, _oClsAnnulation) Then

                            SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_ValidationBL : " & SBOtools.LastErrorString & " (source=" & SBOtools.LastErrorSource & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)

                            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, BasicLib.Constants.TRACE.LOG_WARNING, False, "Opération annulée")

                            AddLog("frmAssistantMiseEnService_ValidationBL : RollBack effectué", BasicLib.Constants.TRACE.LOG_WARNING)

                            oWaiter.Close()

                            Exit Sub

                        End If

                        AddLog("MiseEnService_ValidationBL : Mise à jour de la FE et du contrat de garantie pour " & _oRs.Fields.Item("insID").Value.ToString, BasicLib.Constants.TRACE.LOG_INFO)

                        _oRs.MoveNext()

                    Loop

                    AddLog("MiseEnService_ValidationBL : Creation du contrat de service (Location)", BasicLib.Constants.TRACE.LOG_DETAILS)

                    Dim oCS As SAPbobsCOM.ServiceContracts
                    oCS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

                    ' The contract is built from the wizard's data sources and edit texts. Its
                    ' template, the term type and the rental type come from form data sources, and
                    ' the customer is the wizard's card code.
                    oCS.ContractTemplate = SBOtools.GetValDataSource(pFormUID, "ModeleCon", True)
                    oCS.ServiceType = SAPbobsCOM.BoServiceTypes.bst_Regular
                    oCS.Status = SAPbobsCOM.BoSvcContractStatus.scs_Approved
                    oCS.StartDate = DStr2Date(SBOtools.GetValEditText(pFormUID, "tDateDeb"))
                    oCS.EndDate = DStr2Date(SBOtools.GetValEditText(pFormUID, "tDateFIN"))
                    ' The same end date also fills both the initial and the current end-date user
                    ' fields.
                    oCS.UserFields.Fields.Item("U_IXVINOR_FININIT").Value = DStr2Date(SBOtools.GetValEditText(pFormUID, "tDateFIN"))
                    oCS.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = DStr2Date(SBOtools.GetValEditText(pFormUID, "tDateFIN"))
                    oCS.CustomerCode = frmAssistantMiseEnService_CardCode
                    oCS.Remarks = CType(oItems.Item("tNom").Specific, SAPbouiCOM.EditText).Value.ToString
                    oCS.UserFields.Fields.Item("U_IXVINOR_TermEchu").Value = SBOtools.GetValDataSource(pFormUID, "TermEchu", True)
                    ' When the template quote's payment method is "PRE ENC", the automatic debit
                    ' flag is set to "0". For any other method the field is left untouched.
                    If frmAssistantMiseEnService_DevisModele_PeyMethod = "PRE ENC" Then
                        oCS.UserFields.Fields.Item("U_AUTO_PRELVT").Value = "0"
                    End If
                    SaveRIBData(oCS, SBOtools.GetValDataSource(pFormUID, "RIB", True), SBOtools.GetValDataSource(pFormUID, "RUM", True))

                    oCS.UserFields.Fields.Item("U_TypeLoc").Value = SBOtools.GetValDataSource(pFormUID, "TypeLoc", True)

                    ' An owner is set only when the combo has a selection whose value is not 0.
                    ' Otherwise the contract keeps its default owner.
                    If Not CType(oForm.Items.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then
                        If CType(oForm.Items.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected.Value <> 0 Then oCS.Owner = CType(oForm.Items.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected.Value
                    End If

                    AddLog("MiseEnService_ValidationBL : Ajout des fiches équipements", BasicLib.Constants.TRACE.LOG_DETAILS)

                    ' Uses the same filter as the card update above, but also returns the columns
                    ' needed to fill the contract lines.
                    sSQL = "SELECT InsID, InternalSN, ItemCode, ItemName, ItemGroup, manufSN  FROM OINS WHERE (ItemCode+'@*@'+internalSN) IN (SELECT SRI1.ItemCode+'@*@'+OSRI.IntrSerial FROM SRI1 INNER JOIN OSRI ON OSRI.ItemCode=SRI1.ItemCode AND OSRI.SysSerial=SRI1.SysSerial INNER JOIN OITM ON OITM.ItemCode=SRI1.ItemCode INNER JOIN OITB ON OITB.ItmsGrpCod=OITM.ItmsGrpCod WHERE (SRI1.BaseType = 15) AND (OITB.ItmsGrpNam LIKE 'A%' OR OITB.ItmsGrpNam LIKE 'IMO%' OR OITB.ItmsGrpNam LIKE 'OCC%') AND SRI1.BaseEntry in("

                    For i = 0 To CType(oForm.Items.Item("gSelection").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Count() - 1
                        sSQL = sSQL & CInt(CType(oForm.Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.GetValue(0, CType(oForm.Items.Item("gSelection").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString & ","
                    Next
                    sSQL = sSQL.Substring(0, sSQL.Length - 1) & "))"
                    AddLog(sSQL, BasicLib.Constants.TRACE.LOG_CLAUSE)
                    _oRs.DoQuery(sSQL)

                    ' i counts the filled entries. Only entries 0 to i-1 are used for the
                    ' equipment event rows.
                    ReDim aInsID(_oRs.RecordCount)

                    i = 0
                    ' A new contract already has one line, so Add is called only when another row
                    ' follows. Three cards therefore give two Add calls and three filled lines,
                    ' with no blank line at the end.
                    Do While Not _oRs.EoF

                        ' Each card is recorded on the cancellation object as a contract element.
                        _oClsAnnulation.AddElements(_oRs.Fields.Item("InsID").Value, clsAnnulation.enTypeElement.FicheEquipement)
                        oCS.Lines.InternalSerialNum = _oRs.Fields.Item("InternalSN").Value
                        oCS.Lines.ItemCode = _oRs.Fields.Item("ItemCode").Value
                        oCS.Lines.ItemName = _oRs.Fields.Item("ItemName").Value
                        oCS.Lines.ItemGroup = _oRs.Fields.Item("ItemGroup").Value
                        oCS.Lines.ManufacturerSerialNum = _oRs.Fields.Item("manufSN").Value

                        aInsID(i) = _oRs.Fields.Item("InsID").Value
                        i = i + 1

                        _oRs.MoveNext()

                        If Not _oRs.EoF Then
                            oCS.Lines.Add()
                        End If
                    Loop

                    'Renseignement des user fields entete contrat
                    frmAssistantMiseEnService_SetCSUserFields(pFormUID, oCS)

                    ' On success, GetNewObjectKey returns the new ContractID. Every step below
                    ' depends on that key.
                    lRetCode = oCS.Add()
                    If lRetCode = 0 Then

                        'Récupération de la clé de la transaction
                        lngNewCrDocEntry = SBOcomp.GetNewObjectKey

                        'Historisation du contrat reconstitué
                        AddHistoCtr(lngNewCrDocEntry)

                        'Ajout du lien vers le contrat de service
                        _oClsAnnulation.AddElements(lngNewCrDocEntry, clsAnnulation.enTypeElement.ContratDeService)
                        _oClsAnnulation.ColNewCS.Add(lngNewCrDocEntry)

                        'Creation de l'evenement de création FE dans IXVINOR_LOCAONE_EVTFE
                        For j = 0 To i - 1

                            AddLog("MiseEnService_ValidationBL : Création d'un enregistrement dans IXVINOR_LOCAONE_EVTFE", BasicLib.Constants.TRACE.LOG_DETAILS)
                            ' The code is computed inside the INSERT ... SELECT as the highest
                            ' existing numeric code plus one, and is used for both code and name.
                            ' Coalesce gives '0' on an empty table, and codes 7 and 12 give '13'.
                            ' Text values go through StrClean, while numeric values are inserted
                            ' as they are.
                            sSQL = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) " & _
                            "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & aInsID(j).ToString & ", "
                            sSQL = sSQL & "'" & Objets.StrClean(frmAssistantMiseEnService_CardCode) & "', "
                            sSQL = sSQL & "'" & Format(Date.Now, "yyyyMMdd") & "',"
                            sSQL = sSQL & "'" & Format(Date.Now, "HHmm") & "',"
                            ' Nature 1, then an empty date and four empty labels, follow the fixed
                            ' column order listed in the INSERT.
                            sSQL = sSQL & "1,"
                            sSQL = sSQL & "'',"
                            sSQL = sSQL & "'',"
                            sSQL = sSQL & "'',"
                            sSQL = sSQL & "'',"
                            sSQL = sSQL & "'',"
                            sSQL = sSQL & "'" & Objets.StrClean(SBOcomp.UserName) & "',"
                            sSQL = sSQL & "'" & Objets.StrClean(My.Computer.Name) & "',"
                            sSQL = sSQL & lngNewCrDocEntry.ToString
                            sSQL = sSQL & " FROM [@IXVINOR_LOCAONE_EVTFE]"

                            AddLog("MiseEnService_ValidationBL : " & sSQL, BasicLib.Constants.TRACE.LOG_CLAUSE)
                            _oRs.DoQuery(sSQL)

                            ' Must follow each INSERT directly, because it records the row just
                            ' written for the cancellation.
                            _oClsAnnulation.AddLastEvtFE()

                        Next j

                        'Creation de l'evenement de création du CS dans IXVINOR_LOCAONE_EVTCS
                        AddLog("MiseEnService_ValidationBL : Création d'un événement dans IXVINOR_LOCAONE_EVTCS", BasicLib.Constants.TRACE.LOG_DETAILS)
                        ' Same pattern as the equipment events, but keyed on the contract. The
                        ' contract ID sits third and there is no trailing contract column.
                        sSQL = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " & _
                        "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & lngNewCrDocEntry.ToString & ", "
                        sSQL = sSQL & "'" & Objets.StrClean(frmAssistantMiseEnService_CardCode) & "', "
                        sSQL = sSQL & "'" & Format(Date.Now, "yyyyMMdd") & "',"
                        sSQL = sSQL & "'" & Format(Date.Now, "HHmm") & "',"
                        sSQL = sSQL & "1,"
                        sSQL = sSQL & "'',"
                        sSQL = sSQL & "'',"
                        sSQL = sSQL & "'',"
                        sSQL = sSQL & "'',"
                        sSQL = sSQL & "'',"
                        sSQL = sSQL & "'" & Objets.StrClean(SBOcomp.UserName) & "',"
                        sSQL = sSQL & "'" & Objets.StrClean(My.Computer.Name) & "'"
                        sSQL = sSQL & " FROM [@IXVINOR_LOCAONE_EVTCS]"

                        AddLog("MiseEnService_ValidationBL : " & sSQL, BasicLib.Constants.TRACE.LOG_CLAUSE)
                        _oRs.DoQuery(sSQL)

                        _oClsAnnulation.AddLastEvtCS()

                        AddLog("MiseEnService_ValidationBL : Création du contrat effectuée", BasicLib.Constants.TRACE.LOG_INFO)

                        AddLog("MiseEnService_ValidationBL : Modification de la date du contrat (Bug DI API)", BasicLib.Constants.TRACE.LOG_DETAILS)

                        ' The contract is reloaded after Add and its end date is applied again.
                        ' Any line ending later is then clipped to it: a header end of 31/12 with
                        ' a line end of 15/01 of the next year sets the line to 31/12.
                        oCS.GetByKey(lngNewCrDocEntry)
                        oCS.EndDate = DStr2Date(SBOtools.GetValEditText(pFormUID, "tDateFIN"))

                        For i = 0 To oCS.Lines.Count - 1
                            oCS.Lines.SetCurrentLine(i)
                            If oCS.Lines.EndDate > oCS.EndDate Then oCS.Lines.EndDate = oCS.EndDate
                        Next i

                        ' A failed update here rolls back the contract creation and every earlier
                        ' step.
                        lRetCode = oCS.Update()

                        If lRetCode <> 0 Then

                            SBOcomp.GetLastError(lErrCode, sErrMsg)
                            SBOtools.SetStatusBarMessage("LocaOne : Impossible de mettre à jour la date de fin du contrat, annulation de la mise en service ! Err#" & lErrCode.ToString & ":" & sErrMsg, SAPbouiCOM.BoMessageTime.bmt_Medium, True)

                            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, BasicLib.Constants.TRACE.LOG_WARNING, False, "Opération annulée")

                            AddLog("frmAssistantMiseEnService_ValidationBL : RollBack effectué", BasicLib.Constants.TRACE.LOG_WARNING)

                            oWaiter.Close()

                            Exit Sub

                        Else

                            AddLog("MiseEnService_ValidationBL : Modification du contrat effectuée", BasicLib.Constants.TRACE.LOG_INFO)

                            'Mise à jour du ou des BL
                            AddLog("MiseEnService_ValidationBL : Mise à jour des ZU du/des BL", BasicLib.Constants.TRACE.LOG_DETAILS)

                            'Pour chaque BL sélectionné par l'utilisateur
                            For i = 0 To oGrid.Rows.SelectedRows.Count() - 1

                                ' A fresh delivery note object is fetched for each selected note.
                                ' The selection is read again from the grid in the same order as
                                ' in the channel check.
                                oDocBL = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDeliveryNotes)

                                Dim sIndex As String
                                sIndex = oGrid.DataTable.GetValue(0, oGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString

                                ' U_IXVINOR_MES set to "O" flags the note as put in service. A
                                ' failed Update on any note rolls back the whole service start.
                                oDocBL.GetByKey(sIndex)

                                'Ajout de la ZU MES
                                oDocBL.UserFields.Fields.Item("U_IXVINOR_MES").Value = "O"

                                'Mise à jour du bl avec la nouvelle ZU
                                lRetCode = oDocBL.Update()

                                If lRetCode <> 0 Then

                                    SBOcomp.GetLastError(lErrCode, sErrMsg)
                                    SBOtools.SetStatusBarMessage("LocaOne : Impossible de mettre à jour le BL! Annulation de la mise en service Err#" & lErrCode.ToString & ":" & sErrMsg, SAPbouiCOM.BoMessageTime.bmt_Medium, True)

                                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, BasicLib.Constants.TRACE.LOG_WARNING, False, "Opération annulée")

                                    AddLog("frmAssistantMiseEnService_ValidationBL : RollBack effectué", BasicLib.Constants.TRACE.LOG_WARNING)

                                    oWaiter.Close()

                                    Exit Sub

                                Else

                                    AddLog("MiseEnService_ValidationBL : Modification du BL effectuée (DocEntry=" & sIndex & ")", BasicLib.Constants.TRACE.LOG_INFO)

                                End If

                            Next

                            AddLog("MiseEnService_ValidationBL : Modification du/des BL effectuée", BasicLib.Constants.TRACE.LOG_INFO)

                            AddLog("MiseEnService_ValidationBL : Modification du contrat effectuée", BasicLib.Constants.TRACE.LOG_INFO)

                            'Extention du contrat de service
                            AddLog("MiseEnService_ValidationBL : Ajout d'une extention de contrat dans IXVINOR_ContratService", BasicLib.Constants.TRACE.LOG_DETAILS)

                            ' The extension row is keyed by the contract ID, used for both Code
                            ' and Name.
                            tUTable = SBOcomp.UserTables.Item("IXVINOR_ContratService")

                            tUTable.Code = lngNewCrDocEntry
                            tUTable.Name = lngNewCrDocEntry

                            ' The spot branch clears the alert, frequency, generation day, quote
                            ' and series fields, with frequency unit "A" and document type "F".
                            ' The long-duration branch takes these values from the wizard and uses
                            ' the template quote's DocNum.
                            If cIsPonctuelle Then

                                'Dans le cas d'une mise en service ponctuelle, on désactive l'alerte ainsi que la génération automatique
                                tUTable.UserFields.Fields.Item("U_AlerteTxt").Value = ""
                                tUTable.UserFields.Fields.Item("U_AlerteDate").Value = ""
                                tUTable.UserFields.Fields.Item("U_FrequQte").Value = ""
                                tUTable.UserFields.Fields.Item("U_FrequUnite").Value = "A"
                                tUTable.UserFields.Fields.Item("U_JourGen").Value = ""
                                tUTable.UserFields.Fields.Item("U_TypeDoc").Value = "F"
                                tUTable.UserFields.Fields.Item("U_NumDevis").Value = ""
                                tUTable.UserFields.Fields.Item("U_Souche").Value = ""

                            Else

                                'Dans le cas d'une mise en service longue durée on renseigne les informations de facturation automatique et d'alerte
                                tUTable.UserFields.Fields.Item("U_AlerteTxt").Value = SBOtools.GetValEditText(pFormUID, "tAlerteTex")
                                tUTable.UserFields.Fields.Item("U_AlerteDate").Value = DStr2Date(SBOtools.GetValEditText(pFormUID, "tAlerteDat"))
                                tUTable.UserFields.Fields.Item("U_FrequQte").Value = SBOtools.GetValEditText(pFormUID, "tFrequQte")
                                tUTable.UserFields.Fields.Item("U_FrequUnite").Value = SBOtools.GetValComboBox(pFormUID, "cFrequUnit")
                                tUTable.UserFields.Fields.Item("U_JourGen").Value = SBOtools.GetValEditText(pFormUID, "tJourGen")
                                tUTable.UserFields.Fields.Item("U_TypeDoc").Value = SBOtools.GetValComboBox(pFormUID, "cTypeDoc")
                                tUTable.UserFields.Fields.Item("U_NumDevis").Value = frmAssistantMiseEnService_DevisModele_DocNum.ToString
                                tUTable.UserFields.Fields.Item("U_Souche").Value = SBOtools.GetValComboBox(pFormUID, "cSouche")

                            End If

                            ' A failed Add of the extension row rolls back the contract, the
                            ' events, the quote update and the delivery note flags.
                            If tUTable.Add <> 0 Then

                                SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_Validation : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Medium, True)

                                'Annulation de la transaction
                                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, BasicLib.Constants.TRACE.LOG_WARNING, False, "Opération annulée")
                                AddLog("frmAssistantMiseEnService_ValidationBL : RollBack effectué", BasicLib.Constants.TRACE.LOG_WARNING)

                                oWaiter.Close()

                                Exit Sub

                            Else

                                'Mis à jour de l'identifiant de l'opération de création du contrat reconstitué
                                AddLog("MiseEnService_ValidationBL : Ajout d'une extention de contrat dans IXVINOR_ContratService effectuée", BasicLib.Constants.TRACE.LOG_INFO)

                                ' Save and UpdateActivity run before the commit, so the operation
                                ' record and the activity's NumOp are part of the same
                                ' transaction.
                                frmAssistantMiseEnService_NumOp = _oClsAnnulation.Save()

                                'Mis à jour du champ libre NumOp dans activity
                                UpdateActivity(pFormUID, frmAssistantMiseEnService_NumOp)

                                ' Validation du traitement 
                                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, BasicLib.Constants.TRACE.LOG_WARNING, False, "Opération annulée")

                                'Update Devis Modèle with the contract ID

                                UpdateDevisModeleContractID(lngNewCrDocEntry)

                                ' Arrêt du waiter
                                oWaiter.Close()

                                AddLog("MiseEnService_ValidationBL : Proposition d'impression de document", BasicLib.Constants.TRACE.LOG_INFO)

                                'Proposition d'impression
                                frmSelectionModeleContrat.ResetParam()

                                ' The contract is reloaded to read its customer code and
                                ' ContractID for the print selection form.
                                oCS.GetByKey(lngNewCrDocEntry)

                                ' The print form is configured through shared properties after
                                ' ResetParam. Load(True) also includes the direct debit
                                ' authorisation.
                                frmSelectionModeleContrat.Operation = _oClsAnnulation.NumOperation

                                If cIsPonctuelle Then
                                    ' Contrat de loc ponctuelle

                                    If SBOapp.MessageBox("Voulez-vous générer le document ""Contrat de location ponctuelle""?", , "Oui", "Non") = 1 Then
                                        AddLog("MiseEnService_ValidationBL : Impression de document (Contrat de loc Ponctuelle)", BasicLib.Constants.TRACE.LOG_DETAILS)
                                        frmSelectionModeleContrat.insID = aInsID
                                        frmSelectionModeleContrat.CardCode = oCS.CustomerCode
                                        frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Contrat
                                        frmSelectionModeleContrat.PrefixDoc = "ContratLP"
                                        frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle de contrat"
                                        frmSelectionModeleContrat.ContractID = oCS.ContractID
                                        frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                                    End If

                                Else
                                    ' Avenant de mise en service

                                    If SBOapp.MessageBox("Voulez-vous générer le(s) document(s) ""Avenant de mise en Service""?", , "Oui", "Non") = 1 Then

                                        frmSelectionModeleContrat.insID = aInsID
                                        frmSelectionModeleContrat.CardCode = oCS.CustomerCode
                                        frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                                        frmSelectionModeleContrat.PrefixDoc = "Av_MiseEnServ"
                                        frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                                        frmSelectionModeleContrat.ContractID = oCS.ContractID

                                        'Ajout Autorisation de prélevement si paiement mode par PRELEVEMENT
                                        If SBOapp.MessageBox("Voulez-vous générer le document ""Autorisation de prélèvement""?", , "Oui", "Non") = 1 Then
                                            AddLog("MiseEnService_ValidationBL : Impression de document (Avenant de mise en Service & Autorisation de prélevement)", BasicLib.Constants.TRACE.LOG_DETAILS)
                                            frmSelectionModeleContrat.frmSelectionModeleContrat_Load(True)
                                        Else
                                            AddLog("MiseEnService_ValidationBL : Impression de document (Avenant de mise en Service)", BasicLib.Constants.TRACE.LOG_DETAILS)
                                            frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)

                                        End If
                                    Else

                                        ' When the addendum is declined, the direct debit
                                        ' authorisation is still offered on its own.
                                        If SBOapp.MessageBox("Voulez-vous générer le document ""Autorisation de prélèvement""?", , "Oui", "Non") = 1 Then

                                            AddLog("MiseEnService_ValidationBL : Impression de document (Autorisation de prélevement)", BasicLib.Constants.TRACE.LOG_DETAILS)
                                            frmSelectionModeleContrat.insID = aInsID
                                            frmSelectionModeleContrat.CardCode = oCS.CustomerCode
                                            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.AutorisationDePrelevement
                                            frmSelectionModeleContrat.ContractID = oCS.ContractID

                                            frmSelectionModeleContrat.PrefixDoc = "AutorisPrelev"
                                            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'autorisation de prélèvement"
                                            frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                                        End If


                                    End If
                                End If

                                AddLog("MiseEnService_ValidationBL : Corrige le prochain numéro de contrat de service", BasicLib.Constants.TRACE.LOG_INFO)

                                'Correction du prochain ID de contrat
                                If Not CorrectServiceContractNextKey() Then

                                    SetStatusBarMessage("LocaOne : " & LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                                    SBOapp.MessageBox("La mise en service a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.", , "Ok")

                                Else

                                    SetStatusBarMessage("LocaOne : Mise en service effectuée.", SAPbouiCOM.BoMessageTime.bmt_Medium, False)

                                    SBOapp.MessageBox("Mise en service effectuée.", , "Ok")

                                End If

                                AddLog("MiseEnService_ValidationBL : Fermeture de la fenêtre de l'assistant", BasicLib.Constants.TRACE.LOG_INFO)

                                ' The wizard form is closed only on this success path. Every
                                ' failure leaves it open for the user to retry.
                                oForm.Close()

                            End If

                        End If

                    Else

                        ' The contract Add failed, so nothing from this run is kept. The error
                        ' code and text are read before the rollback and shown in the status bar.
                        SBOcomp.GetLastError(lErrCode, sErrMsg)
                        SBOtools.SetStatusBarMessage("LocaOne : Impossible de créer le contrat de service de location ! Err#" & lErrCode.ToString & ":" & sErrMsg, SAPbouiCOM.BoMessageTime.bmt_Medium, True)

                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, BasicLib.Constants.TRACE.LOG_WARNING, False, "Opération annulée")

                        AddLog("frmAssistantMiseEnService_ValidationBL : RollBack effectué", BasicLib.Constants.TRACE.LOG_WARNING)

                        oWaiter.Close()

                        Exit Sub

                    End If

                Else

                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, BasicLib.Constants.TRACE.LOG_WARNING, False, "Opération annulée")
                    SBOapp.MessageBox("Désolé, la mise en service depuis une Fiche d'Equipement n'est actuellement pas gérée.", , "Ok")

                End If

            Catch ex As Exception

                SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_ValidationBL : " & ex.Message & vbNewLine & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Long, True)

                ' Ending the transaction only when InTransaction is true covers exceptions thrown
                ' after the commit, such as during printing.
                If SBOtools.InTransaction Then EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, BasicLib.Constants.TRACE.LOG_WARNING, False, "Opération annulée")

                AddLog("frmAssistantMiseEnService_ValidationBL : RollBack effectué", BasicLib.Constants.TRACE.LOG_WARNING)

                oWaiter.Close()

            End Try

        Else

            ' The "(Err)" tag marks an invalid value rather than a missing one, and it is removed
            ' before the field label is shown.
            If cTxt.Contains("(Err)") Then
                SBOapp.MessageBox("Veuillez renseigner une information correcte dans le champ " & cTxt.Replace("(Err)", ""), , "Ok")
                AddLog("MiseEnService_ValidationBL : Erreur : les champs ne sont pas correctement renseigné", BasicLib.Constants.TRACE.LOG_DETAILS)
            Else
                SBOapp.MessageBox("Veuillez renseigner une information dans le champ " & cTxt, , "Ok")
                AddLog("MiseEnService_ValidationBL : Erreur : la saisie est incomplète", BasicLib.Constants.TRACE.LOG_DETAILS)
            End If

        End If

        ' This is the only Close on the input-error path, which opened the waiter but did not
        ' close it. The same line is also reached after the success and Catch paths.
        oWaiter.Close()

    End Sub


#End Region

End Module
