' Validates the maintenance start-up wizard, then does all of its database work inside one
' transaction. That work updates the model quotation, updates each equipment card and warranty of
' the selected contracts, creates a new service contract with one line per card, writes event
' rows, re-saves the contract end date and adds an extension row. It then commits. Wizard state is
' read from module-level frmAssistantMiseEnService_* variables, and myAnnul gathers what a later
' cancellation needs. After the commit, the quotation is stamped with the new contract, document
' generation is offered, the next contract key is corrected and the wizard closes.
Imports LorriNo
Imports ObsaTix
Imports ObsaTix.Objets

Partial Module frmAssistantMiseEnService
#Region "Mise en service de contrats de service"

    ''' <summary>
    ''' Entry point run on validation of the wizard form pFormUID. It depends on module-level values
    ''' set earlier by the wizard: the key, customer code, model quotation DocEntry/DocNum and
    ''' payment method.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_ValidationCS(ByVal pFormUID As String)
        Dim objRecordSet As SAPbobsCOM.Recordset
        Dim objRecordSet2 As SAPbobsCOM.Recordset
        Dim sQuery As String = ""
        Dim lRetCode, lErrCode As Integer
        Dim sErrMsg As String = ""
        Dim myServiceContract As SAPbobsCOM.ServiceContracts
        Dim mySrvcCtrt As SAPbobsCOM.ServiceContracts
        Dim myCtrEquCards As SAPbobsCOM.CustomerEquipmentCards
        Dim myDoc As SAPbobsCOM.Documents

        Dim schlData As String = ""
        Dim strNewObjectKey As String
        Dim objForm As SAPbouiCOM.Form
        Dim objFormItems As SAPbouiCOM.Items
        Dim utb As SAPbobsCOM.UserTable


        ' Starts empty. It is resized once the equipment query has run, and receives the insID of
        ' each contract line in line order.
        Dim tabCSInsID(-1) As Integer
        Dim sagence As String = ""
        ' Cancellation record. Each step below stores in it what it changed (quotation, original
        ' site, new contract, events). Save() persists it and returns the operation number.
        Dim myAnnul As New clsAnnulMiseEnServiceCE_CS
        objForm = SBOforms.Item(pFormUID)
        objFormItems = objForm.Items
        ' Column 0 of this grid's data table holds the contract IDs that the two IN lists below
        ' are built from.
        Dim grdSelection As SAPbouiCOM.Grid = objFormItems.Item("gSelection").Specific
        ' Rental wizard types stop here. Only IXVINOR_FAssMESE writes the start log. The Select
        ' has no other branch, so any other type carries on to validation.
        Select Case objForm.TypeEx
            Case "IXVINOR_FAssMES", "IXVINOR_FAssMESP" ' mise en service d'une LOCATION => empecher l'utilisateur de passer par une mise en service CS (entretien)
                SBOTools.SetStatusBarMessage("Une mise en service d'une location ne peut pas être réalisée depuis un CS", SAPbouiCOM.BoMessageTime.bmt_Long, True)
                Exit Sub
            Case "IXVINOR_FAssMESE" ' mise en service d'un contrat (Entretien)
                SBOTools.AddLog("MiseEnService_ValidationCS : Debut (Entretien)", LogLevel.Warning)
        End Select
        '------------------Verification des données-----------
        If frmAssistantMiseEnService_Key Is Nothing Then
            ' A missing wizard key means the wizard state is gone. The method stops here before
            ' any transaction is opened.
            SBOapp.MessageBox("Une erreur est survenue, veuillez relancer l'assistant")
            Exit Sub
        End If
        SBOTools.AddLog("MiseEnService_ValidationCS : Vérification de la saisie", LogLevel.Debug)
        ' An empty result means the input is accepted. Otherwise the result is the field name,
        ' tagged "(Err)" when the value is invalid rather than missing.
        Dim sCheckSaisie As String = frmAssistantMiseEnService_CheckSaisie(pFormUID)
        If sCheckSaisie = String.Empty Then
            Try
                'Début de la Transaction
                SBOTools.StartTransaction()

                '------ Mise à jour du modele de devis
                objRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                objRecordSet2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                myCtrEquCards = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
                mySrvcCtrt = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

                SBOTools.AddLog("MiseEnService_ValidationCS (Entretien) : Mise à jour du devis modèle", LogLevel.Debug)
                ' The model quotation is generated or refreshed first. If that fails, the
                ' transaction opened just above is rolled back and nothing else is written.
                If Not frmAssistantMiseEnService_GenereDevisModele(pFormUID) Then
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Warning, False, "Opération annulée")
                    Exit Sub
                End If

                ' Reads the quotation identified by the module-level DocEntry. Its shipToCode,
                ' aliased as agence, becomes the branch applied to every equipment card further
                ' down.
                objRecordSet.DoQuery("select OQUT.DocEntry as 'docEntry', OQUT.shipToCode as 'agence' from OQUT where DocEntry=" & frmAssistantMiseEnService_DevisModele_DocEntry.ToString)
                ' No row means no quotation to update. Processing still continues, with no branch.
                If Not objRecordSet.EoF Then
                    myDoc = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
                    If myDoc.GetByKey(objRecordSet.Fields.Item("DocEntry").Value.ToString) Then
                        ' The quotation key and its original site value are kept before being
                        ' overwritten, so a cancellation can put them back.
                        myAnnul.DevisModele = myDoc.DocEntry
                        myAnnul.Chantier = myDoc.UserFields.Fields.Item("U_IXVINOR_Chantier").Value
                        ' The site field takes the contract name typed in tNom, and both document
                        ' dates are reset to now before the update.
                        myDoc.UserFields.Fields.Item("U_IXVINOR_Chantier").Value = CType(objFormItems.Item("tNom").Specific, SAPbouiCOM.EditText).Value.ToString
                        myDoc.DocDate = Now()
                        myDoc.DocDueDate = Now()
                        ' Vérification des mises à jours dont l'une renvoye  une erreur
                        If myDoc.Update() <> 0 Then
                            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_ValidationCS (Entretien) : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Warning, False, "Opération annulée")
                            Exit Sub
                        Else
                            SBOTools.AddLog("MiseEnService_ValidationCS (Entretien) : Mise à jour du devis modèle effectuée", LogLevel.Debug)
                        End If
                    Else
                        ' GetByKey failed even though the query found the row. This is treated
                        ' like a failed update.
                        SBOTools.SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_ValidationCS (Entretien) : Impossible de modifier le devis modèles : Devis inaccessible", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        ' Impossible d'accéder au modèle calcul accessoire ou de devis
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Warning, False, "Opération annulée")
                        SBOTools.AddLog("frmAssistantMiseEnService_ValidationCS (Entretien) : RollBack effectué", LogLevel.Warning)
                        Exit Sub
                    End If
                    'mémoriser SCH pour l'affecter à tous les équipements
                    If objRecordSet.Fields.Item("agence").Value.ToString() <> "" Then
                        sagence = objRecordSet.Fields.Item("agence").Value.ToString
                    Else : sagence = Nothing
                    End If

                Else ' pas d'information (erreur ?)
                    sagence = Nothing
                End If

                'mise à jour de la (des) FE et du contrat de garantie
                SBOTools.AddLog("MiseEnService_ValidationCS (Entretien) : Mise à jour de la (des) FE et du contrat de garantie ", LogLevel.Debug)
                ' requete sur les numéros de serie de composants (insID)
                schlData = "SELECT OINS.insID, OINS.internalSN FROM OCTR INNER JOIN CTR1 ON CTR1.ContractID=OCTR.ContractID INNER JOIN OINS ON OINS.InsID=CTR1.InsID WHERE OCTR.ContractID in ("
                ' Boucle sur la liste des contrats de garantie / FE en cours 
                For i = 0 To grdSelection.Rows.SelectedRows.Count - 1
                    ' Each selected grid row adds its contract ID and a comma. Example: selected
                    ' contracts 12 and 15 give "in (12,15,", and the next line trims the last
                    ' comma to give "in (12,15)".
                    schlData = String.Concat(schlData, CType(grdSelection.DataTable.GetValue(0, grdSelection.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)), String).ToString, ",")
                Next
                schlData = String.Concat(schlData.Substring(0, schlData.Length - 1), ")")
                SBOTools.AddLog(schlData, LogLevel.Debug2)
                ' Returns one row per equipment card linked to any selected contract. Each row is
                ' processed in the loop below.
                objRecordSet.DoQuery(schlData)
                While Not objRecordSet.EoF()
                    ' Updates one equipment card and its warranty with the branch, recording the
                    ' change in myAnnul. On failure, SBOTools.LastErrorString and LastErrorSource
                    ' describe the cause, and the whole transaction is rolled back.
                    If Not ModifFEetGarantie(pFormUID, objRecordSet.Fields.Item("insID").Value, sagence, myAnnul) Then
                        ' Impossible de modifier la FE
                        SBOTools.SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_ValidationCS (Entretien) : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Warning, False, "Opération annulée")
                        SBOTools.AddLog("frmAssistantMiseEnService_ValidationCS (Entretien) : RollBack effectué", LogLevel.Warning)
                        Exit Sub
                    Else
                        SBOTools.AddLog("MiseEnService_ValidationCS (Entretien) : Mise à jour de la FE et du contrat de garantie pour " & objRecordSet.Fields.Item("insID").Value.ToString, LogLevel.Detailed)
                    End If
                    ' MoveNext must stay at the end of the loop body. Without it the While never
                    ' reaches EoF.
                    objRecordSet.MoveNext()
                End While

                '------ Création du contrat de service
                SBOTools.AddLog("MiseEnService_ValidationCS : Creation du contrat de service (Entretien)", LogLevel.Debug)

                myServiceContract = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

                ' The contract template comes from the form data source ModeleCon. The contract is
                ' created as an open contract of type sc_Contract.
                myServiceContract.ContractTemplate = SBOTools.GetValDataSource(pFormUID, "ModeleCon", True)
                myServiceContract.ServiceType = SAPbobsCOM.BoServiceTypes.sc_Contract
                myServiceContract.Status = SAPbobsCOM.BoSvcContractStatus.scs_Open
                ' DStr2Date turns the edit-text strings into dates. The start and end dates come
                ' from tDateDeb and tDateFIN.
                myServiceContract.StartDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateDeb"))
                myServiceContract.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                ' The end date typed by the user is written three times: to EndDate,
                ' U_IXVINOR_FININIT and U_IXVINOR_FINCTR. All three are equal when the contract is
                ' created.
                myServiceContract.UserFields.Fields.Item("U_IXVINOR_FININIT").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                myServiceContract.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))

                ' The customer comes from the module-level card code. Remarks reuse the same tNom
                ' text that was written to the quotation site field.
                myServiceContract.CustomerCode = frmAssistantMiseEnService_CardCode
                myServiceContract.Remarks = CType(objFormItems.Item("tNom").Specific, SAPbouiCOM.EditText).Value.ToString
                myServiceContract.UserFields.Fields.Item("U_IXVINOR_TermEchu").Value = SBOTools.GetValDataSource(pFormUID, "TermEchu", True)
                ' Stores the bank account and mandate references chosen in the wizard on the
                ' contract before it is added.
                SaveRIBData(myServiceContract, SBOTools.GetValDataSource(pFormUID, "RIB", True), SBOTools.GetValDataSource(pFormUID, "RUM", True))

                ' Type (Parc ou marchandise)
                myServiceContract.UserFields.Fields.Item("U_TypeLoc").Value = SBOTools.GetValDataSource(pFormUID, "TypeLoc", True)
                ' Owner is set only when the combo has a selection whose value is not 0. Otherwise
                ' the contract keeps its default owner.
                If CType(objFormItems.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected IsNot Nothing Then
                    If CType(objFormItems.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected.Value <> 0 Then
                        myServiceContract.Owner = CType(CType(objFormItems.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected.Value, Integer)
                    End If
                End If
                '---Ajout des fiches équipements
                SBOTools.AddLog("MiseEnService_ValidationCS : Ajout des fiches équipements", LogLevel.Debug)
                ' Same IN list as the earlier query, with the item and serial columns needed to
                ' build the contract lines.
                schlData = "SELECT OINS.insID, OINS.internalSN, OINS.ItemCode, OINS.ItemName, OINS.ItemGroup, OINS.manufSN " &
                            "  FROM OCTR INNER JOIN CTR1 ON CTR1.ContractID=OCTR.ContractID INNER JOIN OINS ON OINS.InsID=CTR1.InsID WHERE OCTR.ContractID in ("
                ' Boucle sur la liste des contrats de garantie / FE en cours 
                For i = 0 To grdSelection.Rows.SelectedRows.Count - 1
                    schlData = String.Concat(schlData, CType(grdSelection.DataTable.GetValue(0, grdSelection.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)), String).ToString, ",")
                Next
                schlData = String.Concat(schlData.Substring(0, schlData.Length - 1), ")")
                SBOTools.AddLog(schlData, LogLevel.Debug2)
                objRecordSet.DoQuery(schlData)
                ' Sized from RecordCount. With VB array bounds this gives RecordCount + 1 slots; j
                ' counts the ones filled.
                ReDim tabCSInsID(objRecordSet.RecordCount) ' definit la taille du tableau final
                Dim j As Integer = 0
                While Not objRecordSet.EoF()
                    ' The Lines collection already has a current line. Each row fills it, and Add
                    ' is called only when another row follows. Example: 3 cards → fill, Add, fill,
                    ' Add, fill, giving 3 lines and no blank trailing line.
                    With myServiceContract.Lines
                        .InternalSerialNum = objRecordSet.Fields.Item("InternalSN").Value
                        .ItemCode = objRecordSet.Fields.Item("ItemCode").Value
                        .ItemName = objRecordSet.Fields.Item("ItemName").Value
                        .ItemGroup = objRecordSet.Fields.Item("ItemGroup").Value
                        .ManufacturerSerialNum = objRecordSet.Fields.Item("manufSN").Value
                    End With
                    ' tabCSInsID(j) matches contract line j. Index i is later used in the event
                    ' loop and handed to document generation.
                    tabCSInsID(j) = objRecordSet.Fields.Item("InsID").Value
                    j += 1
                    objRecordSet.MoveNext()
                    If Not objRecordSet.EoF Then
                        myServiceContract.Lines.Add()
                    End If
                End While

                ' Traiter la modif sur lautorisartion de prélèvement
                If frmAssistantMiseEnService_DevisModele_PeyMethod = "PRE ENC" Then
                    myServiceContract.UserFields.Fields.Item("U_AUTO_PRELVT").Value = "0"
                End If

                ' On va chercher à recopier tous les champs du contrat (ainé et seconds) vers le contrat de service
                ' Si des champs sont renseignés
                frmAssistantMiseEnService_SetCSUserFields(pFormUID, myServiceContract)

                '--- Ajout effectif du contrat de service
                lRetCode = myServiceContract.Add()

                If lRetCode <> 0 Then
                    ' Impossible de créer le contrat de service
                    SBOcomp.GetLastError(lErrCode, sErrMsg)
                    SBOTools.SetStatusBarMessage("LocaOne : Impossible de créer le contrat de service d'entretien ! Err#" & lErrCode.ToString & ":" & sErrMsg, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Warning, False, "Opération annulée")
                    SBOTools.AddLog("frmAssistantMiseEnService_ValidationCS : RollBack effectué", LogLevel.Warning)
                    Exit Sub
                End If

                'Récupère le dernier clé créée dans la collection
                strNewObjectKey = SBOcomp.GetNewObjectKey()

                ' Ajout de l'identifiant de contrat pour la MISEENSVC
                AddHistoCtr(strNewObjectKey)
                ' Recording the new contract here lets a cancellation find and undo it.
                myAnnul.ColNewCS.Add(strNewObjectKey)
                ' One equipment event per contract line, using indices 0 to j-1 of tabCSInsID.
                For i = 0 To j - 1
                    '----Ajouter un evenement Fiches equipements
                    SBOTools.AddLog("MiseEnService_ValidationCS : Création d'un enregistrement dans IXVINOR_LOCAONE_EVTFE", LogLevel.Debug)
                    schlData = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] "
                    schlData &= "([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) "
                    ' Code and Name are both computed in SQL as the highest numeric code + 1, cast
                    ' to text. An empty table gives '0'; existing codes 41 and 42 give '43'. Every
                    ' existing code must convert to an integer for the cast to succeed.
                    schlData &= "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), "

                    ' The insID and the contract key are written as bare numbers. The customer
                    ' code, user and computer names are quoted and passed through StrClean first.
                    schlData &= tabCSInsID(i).ToString & ", "
                    schlData &= "'" & StrClean(frmAssistantMiseEnService_CardCode) & "', "
                    ' The date is stored as yyyyMMdd text and the time as HHmm text. Nature is 1,
                    ' and Date1 plus the four labels are empty strings.
                    schlData &= "'" & Format(Date.Now, "yyyyMMdd") & "',"
                    schlData &= "'" & Format(Date.Now, "HHmm") & "',"
                    schlData &= "1,"
                    schlData &= "'',"
                    schlData &= "'',"
                    schlData &= "'',"
                    schlData &= "'',"
                    schlData &= "'',"
                    schlData &= "'" & StrClean(SBOcomp.UserName) & "',"
                    schlData &= "'" & StrClean(My.Computer.Name) & "',"
                    schlData &= strNewObjectKey.ToString
                    schlData &= " FROM [@IXVINOR_LOCAONE_EVTFE]"
                    SBOTools.AddLog("MiseEnService_ValidationCS : " & schlData, LogLevel.Debug2)
                    ' The insert runs through the recordset inside the open transaction, so a
                    ' later rollback removes it as well.
                    objRecordSet.DoQuery(schlData)
                    ' créé ou mis à jour le dernier évènement de la FE
                    myAnnul.AddLastEvtFE()
                Next
                '---- > Ajouter événement Contrat (BdC)
                SBOTools.AddLog("MiseEnService_ValidationCS : Création d'un événement dans IXVINOR_LOCAONE_EVTCS", LogLevel.Debug)
                ' Same numbering and column pattern as the equipment events, written once for the
                ' whole contract keyed by its new ContractID.
                schlData = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] "
                schlData &= "([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) "
                schlData &= "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), "

                schlData &= strNewObjectKey.ToString & ", "
                schlData &= "'" & StrClean(frmAssistantMiseEnService_CardCode) & "', "
                schlData &= "'" & Format(Date.Now, "yyyyMMdd") & "',"
                schlData &= "'" & Format(Date.Now, "HHmm") & "',"
                schlData &= "1,"
                schlData &= "'',"
                schlData &= "'',"
                schlData &= "'',"
                schlData &= "'',"
                schlData &= "'',"
                schlData &= "'" & StrClean(SBOcomp.UserName) & "',"
                schlData &= "'" & StrClean(My.Computer.Name) & "'"
                schlData &= " FROM [@IXVINOR_LOCAONE_EVTCS]"
                SBOTools.AddLog("MiseEnService_ValidationCS : " & schlData, LogLevel.Debug2)
                objRecordSet.DoQuery(schlData)
                ' mettre à jour ou créer le dernier ev. CS
                myAnnul.AddLastEvtCS()
                SBOTools.AddLog("MiseEnService_ValidationCS : Création du contrat effectuée", LogLevel.Detailed)

                'bug API 20140319 - La date de fin ne peut pas être mise à jour 
                SBOTools.AddLog("MiseEnService_ValidationCS : Modification de la date du contrat (Bug DI API)", LogLevel.Debug)
                ' The contract is reloaded from the database and the end date is applied a second
                ' time. Each line's end date is then pulled back to the contract end date; a line
                ' ending after it is shortened, one ending earlier is left as is.
                myServiceContract.GetByKey(strNewObjectKey)
                myServiceContract.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                ' (bug API suite ok) et+ on boucle sur les lignes du contrat pour saisir les dates pour toutes les fiches pour l'affichage.
                For i = 0 To myServiceContract.Lines.Count - 1
                    ' SetCurrentLine selects the line that the following EndDate reads and writes
                    ' apply to.
                    myServiceContract.Lines.SetCurrentLine(i)
                    If myServiceContract.Lines.EndDate > myServiceContract.EndDate Then
                        myServiceContract.Lines.EndDate = myServiceContract.EndDate
                    End If
                Next
                ' A failure here rolls back everything, including the contract Add and the event
                ' inserts above.
                lRetCode = myServiceContract.Update()
                If lRetCode <> 0 Then
                    ' Impossible de modifier le contrat de service
                    SBOcomp.GetLastError(lErrCode, sErrMsg)
                    SBOTools.SetStatusBarMessage("LocaOne : Impossible de mettre à jour la date de fin du contrat, annulation de la mise en service ! Err#" & lErrCode.ToString & ":" & sErrMsg, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Warning, False, "Opération annulée")
                    SBOTools.AddLog("frmAssistantMiseEnService_ValidationCS : RollBack effectué", LogLevel.Warning)
                    Exit Sub
                Else
                    SBOTools.AddLog("MiseEnService_ValidationCS : Modification du contrat effectuée", LogLevel.Detailed)
                End If

                '---- > Ajout du complément dans la table des contrats de service
                SBOTools.AddLog("MiseEnService_ValidationCS : Ajout d'une extention de contrat dans IXVINOR_ContratService", LogLevel.Debug)
                ' One extension row per contract. Code and Name are both the new contract key, so
                ' a row already using that code would make Add fail.
                utb = SBOcomp.UserTables.Item("IXVINOR_ContratService")
                utb.Code = strNewObjectKey
                utb.Name = strNewObjectKey
                utb.UserFields.Fields.Item("U_AlerteTxt").Value = SBOTools.GetValEditText(pFormUID, "tAlerteTex")
                ' Alert, frequency, generation day, document type and series settings are copied
                ' from the wizard fields onto the extension row.
                utb.UserFields.Fields.Item("U_AlerteDate").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tAlerteDat"))
                utb.UserFields.Fields.Item("U_FrequQte").Value = SBOTools.GetValEditText(pFormUID, "tFrequQte")
                utb.UserFields.Fields.Item("U_FrequUnite").Value = SBOTools.GetValComboBox(pFormUID, "cFrequUnit")
                utb.UserFields.Fields.Item("U_JourGen").Value = SBOTools.GetValEditText(pFormUID, "tJourGen")
                utb.UserFields.Fields.Item("U_TypeDoc").Value = SBOTools.GetValComboBox(pFormUID, "cTypeDoc")
                ' Stores the quotation DocNum, not its DocEntry.
                utb.UserFields.Fields.Item("U_NumDevis").Value = frmAssistantMiseEnService_DevisModele_DocNum.ToString
                utb.UserFields.Fields.Item("U_Souche").Value = SBOTools.GetValComboBox(pFormUID, "cSouche")

                lRetCode = utb.Add
                If lRetCode <> 0 Then
                    ' Impossible d'ajouter la mise en service
                    SBOTools.SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_ValidationCS : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Warning, False, "Opération annulée")
                    SBOTools.AddLog("frmAssistantMiseEnService_ValidationCS : RollBack effectué", LogLevel.Warning)
                    Exit Sub
                End If
                SBOTools.AddLog("MiseEnService_ValidationCS : Ajout d'une extention de contrat dans IXVINOR_ContratService effectuée", LogLevel.Detailed)

                ' Both run before the commit, so the cancellation record and the activity update
                ' become part of the transaction.
                frmAssistantMiseEnService_NumOp = myAnnul.Save()
                UpdateActivity(pFormUID, frmAssistantMiseEnService_NumOp)
                ' Commit point. Failures after this line are reported but no longer rolled back.
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, LogLevel.Warning, False, "Opération annulée")
                '---- Mise en service effectuée, on met à jour le modele de devis
                UpdateDevisModeleContractID(strNewObjectKey)

                'On ne sort plus directement les infos, mais on redirige vers l'assistant de modèle de document
                SBOTools.AddLog("MiseEnService_ValidationCS : Proposition d'impression de document", LogLevel.Detailed)
                ' ResetParam clears earlier settings. The reload lets ContractID and CustomerCode
                ' be read from the saved contract.
                frmSelectionModeleContrat.ResetParam()
                myServiceContract.GetByKey(strNewObjectKey)
                'FP-5135 on met à jour le numéro d'opération utiliser lors de la creation du contrat
                frmSelectionModeleContrat.Operation = myAnnul.NumOperation
                ' MessageBox returns 1 for the first button, "Oui".
                Dim result As Integer = SBOapp.MessageBox("Voulez-vous générer le(s) document(s) ""Contrat d'entretien""?", 1, "Oui", "Non", "")
                If result = 1 Then
                    ' Maintenance contract documents use the Avenant model type with the equipment
                    ' insIDs. The answer to the direct-debit question decides the flag passed to
                    ' frmSelectionModeleContrat_Load.
                    frmSelectionModeleContrat.insID = tabCSInsID
                    frmSelectionModeleContrat.CardCode = myServiceContract.CustomerCode
                    frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                    frmSelectionModeleContrat.PrefixDoc = "ContratEnt"
                    frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle de contrat"
                    frmSelectionModeleContrat.ContractID = myServiceContract.ContractID
                    Dim result2 As Integer = SBOapp.MessageBox("Voulez-vous générer le document ""Autorisation de prélèvement""?", 1, "Oui", "Non", "")
                    If result2 = 1 Then
                        SBOTools.AddLog("MiseEnService_ValidationFE :  Impression de document (Contrat d'entretien & Autorisation de prélèvement)", LogLevel.Debug)
                        frmSelectionModeleContrat.frmSelectionModeleContrat_Load(True)
                    Else
                        SBOTools.AddLog("MiseEnService_ValidationFE :  Impression de document (Contrat d'entretien)", LogLevel.Debug)
                        frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                    End If
                Else
                    ' If contract documents are declined, the direct-debit authorisation alone can
                    ' still be produced, with no equipment list.
                    Dim result3 As Integer = SBOapp.MessageBox("Voulez-vous générer le document ""Autorisation de prélèvement""?", 1, "Oui", "Non", "")
                    If result3 = 1 Then
                        SBOTools.AddLog("MiseEnService_ValidationFE : Impression de document (Autorisation de prélèvement)", LogLevel.Debug)
                        frmSelectionModeleContrat.insID = Nothing
                        frmSelectionModeleContrat.CardCode = myServiceContract.CustomerCode
                        frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.AutorisationDePrelevement
                        frmSelectionModeleContrat.ContractID = myServiceContract.ContractID
                        frmSelectionModeleContrat.PrefixDoc = "AutorisPrelev"
                        frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'autorisation de prélèvement"
                        frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                    End If
                End If

                '--- Corrige le prochain numéro de contrat de service
                SBOTools.AddLog("MiseEnService_ValidationCS : Corrige le prochain numéro de contrat de service", LogLevel.Detailed)
                ' Runs after the commit. A failure only warns the user; the service start-up
                ' itself is kept.
                If Not SBOTools.CorrectServiceContractNextKey() Then
                    SBOTools.SetStatusBarMessage("LocaOne : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    SBOapp.MessageBox("La mise en service a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.")
                Else
                    ' Fin du process
                    SBOTools.SetStatusBarMessage("LocaOne : Mise en service effectuée.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    SBOapp.MessageBox("Mise en service effectuée.")

                End If
                SBOTools.AddLog("MiseEnService_ValidationCS : Fermeture de la fenêtre de l'assistant", LogLevel.Detailed)
                ' Reached on both outcomes of the key correction, so the wizard closes once the
                ' commit has succeeded and no exception was raised.
                objForm.Close()
            Catch ex As Exception
                ' An exception anywhere in the Try lands here. The rollback runs only while a
                ' transaction is open, which is not the case once the commit has happened. The
                ' wizard form is left open.
                SBOTools.SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_ValidationCS : " & ex.Message & vbNewLine & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                If SBOTools.InTransaction Then
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Warning, False, "Opération annulée")
                End If
                SBOTools.AddLog("frmAssistantMiseEnService_ValidationCS : RollBack effectué", LogLevel.Warning)
            End Try
        Else
            ' The "(Err)" tag selects the invalid-value message and is removed before the field
            ' name is shown. Untagged names mean the field was left empty.
            If sCheckSaisie.Contains("(Err)") Then
                SBOapp.MessageBox("Veuillez renseigner une information correcte dans le champ " & sCheckSaisie.Replace("(Err)", ""))
                SBOTools.AddLog("MiseEnService_ValidationCS : Erreur : les champs ne sont pas correctement renseigné", LogLevel.Debug)
            Else
                SBOapp.MessageBox("Veuillez renseigner une information dans le champ " & sCheckSaisie)
                SBOTools.AddLog("MiseEnService_ValidationCS : Erreur : la saisie est incomplète", LogLevel.Debug)
            End If

        End If
    End Sub
#End Region
End Module
