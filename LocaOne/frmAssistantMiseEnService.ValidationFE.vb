' Validates the commissioning assistant and, inside one DI API transaction, writes everything the
' commissioning needs. For the long-term and maintenance forms it first generates and updates a
' model quotation. It then updates each selected equipment card through ModifFEetGarantie and
' creates or updates a service contract with one line per selected equipment. It inserts event
' rows into the EVTFE and EVTCS user tables and writes an extension row to IXVINOR_ContratService
' before committing. Module fields set elsewhere (frmAssistantMiseEnService_Key, the DevisModele
' DocEntry, DocNum and payment method, and CardCode) must already be filled. After the commit the
' code links the quotation to the contract, offers document generation, runs the contract next-key
' correction and closes the form.
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports LorriNo
Imports ObsaTix.Objets

Partial Module frmAssistantMiseEnService

#Region "Méthodes"


    ''' <summary>
    ''' Entry point for the assistant's validation. pFormUID selects the open form, and its TypeEx
    ''' picks one of three variants: IXVINOR_FAssMESP, IXVINOR_FAssMES or IXVINOR_FAssMESE. The
    ''' grid's selected rows supply the equipment. Each failure after StartTransaction that is
    ''' tested for rolls back, closes the waiter and leaves the form open; only the full success
    ''' path closes it.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_ValidationFE(ByVal pFormUID As String)
        Dim RentContractDoc As SAPbobsCOM.ServiceContracts = Nothing
        Dim CustomerEquipmentCardDoc As SAPbobsCOM.CustomerEquipmentCards

        Dim oDM As SAPbobsCOM.Documents
        Dim oGrid As SAPbouiCOM.Grid
        Dim errCode As Integer
        Dim errMsg As String = ""
        ' Starts as an empty array. It is resized once the equipment query has run, filled with
        ' the InsID of each selected equipment in query order, and then handed to
        ' frmSelectionModeleContrat.insID.
        Dim InsIDArray(-1) As Integer
        ' Set only when an existing IXVINOR_ContratService row is found for the contract, so that
        ' row is updated instead of a new one being added.
        Dim isUpDate As Boolean = False
        Dim newContractID As String
        Dim oREC1, oREC2 As SAPbobsCOM.Recordset
        Dim oUT As SAPbobsCOM.UserTable
        Dim sqlstr As String = ""


        ' Receives the integer returned by the tracker's Save and is passed on unchanged to
        ' UpdateActivity.
        Dim exitVar As Integer
        Dim ErrAssist As String        ' Erreur dans le formulaire (champs non renseigné)
        ' Despite its name, this holds the model quotation's shipToCode (agence), passed to
        ' ModifFEetGarantie for every equipment. It can hold the agency code, Nothing when the
        ' agency is blank or the quotation was not found, or String.Empty for the ponctuelle form.
        Dim LastDevisModeleDocEntry As String
        ' The waiter is shown just before the transaction starts and is closed on every exit
        ' inside the Try, including the Catch.
        Dim oWaiter As New MG2S_Waiter.clsWaiter()

        'Création de l'objet clsAnnulMiseEnService spécifique à la mise en service
        Dim oAnnulMiseEnService



        Dim oForm As SAPbouiCOM.Form

        oForm = SBOforms.Item(pFormUID)
        Dim oItems As SAPbouiCOM.Items
        oItems = oForm.Items
        ' Column 0 of this grid's DataTable holds the equipment InsID. Every IN list and event
        ' insert below reads it from the selected rows.
        oGrid = oItems.Item("gSelection").Specific
        ' Création du bloc
        Select Case oForm.TypeEx
            Case "IXVINOR_FAssMESP"
                SBOTools.AddLog("MiseEnService_ValidationFE : Debut (Ponctuelle)", enLogType.InfoTransaction)
                oAnnulMiseEnService = New clsAnnulMiseEnServiceCD_FE()
            Case "IXVINOR_FAssMES"
                SBOTools.AddLog("MiseEnService_ValidationFE : Debut (Longue durée)", enLogType.InfoTransaction)
                oAnnulMiseEnService = New clsAnnulMiseEnServiceLD_FE()
            Case "IXVINOR_FAssMESE"
                SBOTools.AddLog("MiseEnService_ValidationFE : Debut (Entretien)", enLogType.InfoTransaction)
                oAnnulMiseEnService = New clsAnnulMiseEnServiceCE_FE()

        End Select
        ' Without the assistant key nothing is written and no transaction is opened.
        If frmAssistantMiseEnService_Key Is Nothing Then
            SBOapp.MessageBox("Une erreur est survenue, veuillez relancer l'assistant")
            Exit Sub
        End If

        SBOTools.AddLog("MiseEnService_ValidationFE : Verification de la saisie", enLogType.InfoTrace)
        ' An empty result means the input is complete. Otherwise the result is a field label,
        ' tagged with "(Err)" when the value is invalid rather than missing; the Else branch at
        ' the end shows the matching message.
        ErrAssist = frmAssistantMiseEnService_CheckSaisie(pFormUID)
        If ErrAssist = String.Empty Then

            Try
                ' The transaction starts before any business object is written, so each rollback
                ' below also undoes the quotation and equipment card updates already made.
                oWaiter.Show("Traitement en cours..." & vbCrLf & "Merci de bien vouloir patienter...", "CC")
                SBOTools.StartTransaction()

                oREC1 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oREC2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)



                CustomerEquipmentCardDoc = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
                RentContractDoc = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

                ' ================================================================
                ' 20130521 : Modif pour la prise en compte de la longue duree
                '          : Mise a jour du devis modele avec modification de la saisie ecran
                ' ================================================================
                If SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssMES" Or _
                   SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssMESE" Then
                    ' ================================================================

                    ' Génération du devis modèle
                    If Not frmAssistantMiseEnService_GenereDevisModele(pFormUID) Then
                        ' The generation step runs before the query below because that query reads
                        ' the module field frmAssistantMiseEnService_DevisModele_DocEntry.
                        SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True)
                        oWaiter.Close()
                        Exit Sub
                    End If

                    ' =========================================================================
                    ' 20130521 : Modif pour la prise en compte de la longue durée
                    '          : Mise a jour du devis modele avec modification de la saisie ecran
                    ' =========================================================================

                    SBOTools.AddLog("MiseEnService_ValidationFE : Mise à jour du devis modèle", enLogType.InfoTrace)

                    ' Reads back the model quotation by DocEntry. Its shipToCode is kept under the
                    ' alias agence for the equipment card updates.
                    oREC1.DoQuery("select OQUT.DocEntry as 'docEntry', OQUT.shipToCode as 'agence' from OQUT where DocEntry=" & frmAssistantMiseEnService_DevisModele_DocEntry.ToString)

                    ' Sauvegarde de la date du cs
                    If Not oREC1.EoF Then
                        oDM = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
                        ' The quotation is loaded as a DI Quotations object so its user field and
                        ' dates can be changed and saved with Update.
                        If oDM.GetByKey(CInt(oREC1.Fields.Item("DocEntry").Value.ToString)) Then

                            ' Ajout de la date DM pour Begin longue durée
                            oAnnulMiseEnService.DevisModele = oREC1.Fields.Item("DocEntry").Value.ToString
                            ' The tracker gets the quotation's previous Chantier value before the
                            ' next statement overwrites it with the form's tNom text.
                            oAnnulMiseEnService.Chantier = oDM.UserFields.Fields.Item("U_IXVINOR_Chantier").Value


                            '' Saisie du champs chantier du DevisModele
                            oDM.UserFields.Fields.Item("U_IXVINOR_Chantier").Value = CType(oItems.Item("tNom").Specific, SAPbouiCOM.EditText).Value.ToString

                            ' Both the document date and the due date of the model quotation are
                            ' reset to the moment of validation.
                            oDM.DocDate = Now()
                            oDM.DocDueDate = Now

                            ' A failed quotation update rolls back the generated quotation too,
                            ' because both are inside the same transaction.
                            If (oDM.Update <> 0) Then
                                SBOTools.SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_ValidationFE : " & SBOcomp.GetLastErrorDescription, , True)

                                ' Annulation des transactions effectuées
                                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True)
                                SBOTools.AddLog("frmAssistantMiseEnService_ValidationFE : RollBack effectué", enLogType.InfoTransaction)
                                oWaiter.Close()
                                Exit Sub
                            Else
                                SBOTools.AddLog("MiseEnService_ValidationFE : Mise à jour du devis modèle effectuée", enLogType.Information)
                            End If

                        Else
                            ' When the quotation cannot be loaded, only a status message is shown
                            ' and processing continues with the agency read from the query.
                            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_ValidationFE : Impossible de modifier le devis modèles : Devis inaccessible", , True)
                        End If


                        ' Sauvegarde de l'agence du chantier (pour la FE)
                        If oREC1.Fields.Item("agence").Value.ToString <> "" Then
                            ' A blank agency becomes Nothing, not an empty string, so the
                            ' equipment step receives Nothing in that case.
                            LastDevisModeleDocEntry = oREC1.Fields.Item("agence").Value.ToString()
                        Else
                            LastDevisModeleDocEntry = Nothing
                        End If
                    Else
                        LastDevisModeleDocEntry = Nothing
                    End If

                Else   ' Ponctuelle
                    LastDevisModeleDocEntry = String.Empty
                End If

                ' Chargement des équipements
                ' Sélection des équipements
                sqlstr = "SELECT insID, internalSN FROM OINS WHERE InsID in("
                For itemCount As Integer = 0 To oGrid.Rows.SelectedRows.Count - 1
                    ' SelectedRows.Item with ot_RowOrder returns a grid row index, and GetValue(0,
                    ' row) reads that row's InsID.
                    sqlstr = sqlstr & oGrid.DataTable.GetValue(0, oGrid.Rows.SelectedRows.Item(itemCount, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString & ","
                Next
                oREC1.DoQuery(sqlstr.Substring(0, sqlstr.Length - 1) & ")")

                ' One ModifFEetGarantie call runs per equipment. The first failure rolls back
                ' everything done so far, including earlier equipment cards and the quotation.
                While Not oREC1.EoF

                    SBOTools.AddLog("MiseEnService_ValidationFE : Mise à jour de la FE et du contrat de garantie ", enLogType.InfoTrace)

                    ' Mise a jour de l'objet CustomerEquipmentCard
                    If Not ModifFEetGarantie(pFormUID, oREC1.Fields.Item("insID").Value, LastDevisModeleDocEntry, oAnnulMiseEnService) Then             ' Erreur
                        ' The error text and source come from SBOTools, which ModifFEetGarantie is
                        ' expected to fill when it returns False.
                        SBOTools.SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_ValidationFE : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", , True)

                        ' Annulation des transactions effectuées
                        SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True)
                        SBOTools.AddLog("frmAssistantMiseEnService_ValidationFE : RollBack effectué", enLogType.InfoTransaction)
                        oWaiter.Close()
                        Exit Sub
                    Else
                        SBOTools.AddLog("MiseEnService_ValidationFE : Mise à jour de la FE et du contrat de garantie effectuée", enLogType.Information)

                    End If


                    oREC1.MoveNext()
                End While


                SBOTools.AddLog("MiseEnService_ValidationFE : Création du contrat de location", enLogType.InfoTrace)

                ' Creation du contrat de location

                RentContractDoc = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
                ' A non-empty NumDemande means a pre-registered contract exists. It is loaded by
                ' key here and updated later, while an empty NumDemande builds a new contract from
                ' the template.
                If SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("NumDemande").ValueEx <> "" Then
                    If RentContractDoc.GetByKey(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("NumDemande").ValueEx) = False Then
                        SBOcomp.GetLastError(errCode, errMsg)
                        SBOTools.SetStatusBarMessage("LocaOne : Impossible d'acceder au contrat de service préenregistré ! Err#" & errCode.ToString & ":" & errMsg, , True)
                        ' Annulation des transactions effectuées
                        SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True)
                        oWaiter.Close()
                        Exit Sub
                    End If
                End If

                ' Cas ou la mise en service est faite depuis le bouton "Nouveau contrat"
                If SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("NumDemande").ValueEx = "" Then
                    ' Pareil que ModeleCon...
                    RentContractDoc.ContractTemplate = SBOTools.GetValDataSource(pFormUID, "ModeleCon", True)

                    RentContractDoc.ServiceType = SAPbobsCOM.BoServiceTypes.srt_Regular
                    RentContractDoc.Status = SAPbobsCOM.BoSvcContractStatus.scs_Approved

                    ' With ct_SerialNumber, each contract line identifies one equipment by its
                    ' internal serial number.
                    RentContractDoc.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber

                    ' Dates du contrat de location et du contrat e service (elles doivent être les mêmes?)
                    RentContractDoc.StartDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateDeb"))
                    RentContractDoc.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))

                    ' Si l'utilisateur peut modifier la date de fin sans modif du type d'engt, il faut sauvegarder
                    ' la date de fin initiale en cas de retour force à l'etat ouvert ( echue (E)  --> ouverte (O))
                    RentContractDoc.UserFields.Fields.Item("U_IXVINOR_FININIT").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))

                    ' U_IXVINOR_FININIT and U_IXVINOR_FINCTR both start equal to the contract end
                    ' date typed in tDateFIN.
                    RentContractDoc.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))

                    RentContractDoc.CustomerCode = SBOTools.GetValDataSource(pFormUID, "Client", True)


                    ' The site name from tNom becomes the contract remarks, the same value written
                    ' to the quotation's Chantier field.
                    RentContractDoc.Remarks = CType(oItems.Item("tNom").Specific, SAPbouiCOM.EditText).Value.ToString


                    RentContractDoc.UserFields.Fields.Item("U_IXVINOR_TermEchu").Value = SBOTools.GetValDataSource(pFormUID, "TermEchu", True)


                Else
                    ' For a pre-registered contract, the tracker keeps its current start and end
                    ' dates before any change, and Demande marks this case. Template, type of
                    ' service and dates are left as loaded.
                    oAnnulMiseEnService.Demande = True
                    oAnnulMiseEnService.ancienneDateFin = RentContractDoc.EndDate
                    oAnnulMiseEnService.ancienneDateDebut = RentContractDoc.StartDate
                    RentContractDoc.Status = SAPbobsCOM.BoSvcContractStatus.scs_Approved
                    RentContractDoc.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber
                    RentContractDoc.Remarks = CType(oItems.Item("tNom").Specific, SAPbouiCOM.EditText).Value.ToString
                    RentContractDoc.UserFields.Fields.Item("U_IXVINOR_TermEchu").Value = SBOTools.GetValDataSource(pFormUID, "TermEchu", True)   ' Terme Echu
                End If


                ' TypeLoc is written in both branches, as are the RIB/RUM data and the owner
                ' below.
                RentContractDoc.UserFields.Fields.Item("U_TypeLoc").Value = SBOTools.GetValDataSource(pFormUID, "TypeLoc", True)

                ' Sauvegarde des informations de compensation dans le contrat
                ' Cette méthode sauvegarde d'infos dans le contrat (elle fait donc partie de la transaction qui va crée le contrat)
                SaveRIBData(RentContractDoc, SBOTools.GetValDataSource(pFormUID, "RIB", True), SBOTools.GetValDataSource(pFormUID, "RUM", True))

                ' The owner is changed only when a value is selected and it is not 0. Otherwise
                ' the contract keeps the owner it already has.
                If CType(oItems.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected IsNot Nothing Then
                    If CType(oItems.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected.Value <> 0 Then
                        RentContractDoc.Owner = CType(oItems.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected.Value
                    End If
                End If


                ' Ajout des équipements au contrat de location (les lignes)
                If SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssMESE" Then
                    SBOTools.AddLog("MiseEnService_ValidationFE : Ajout des FE au contrat d'entretien", enLogType.InfoTrace)
                Else
                    SBOTools.AddLog("MiseEnService_ValidationFE : Ajout des FE au contrat de location", enLogType.InfoTrace)
                End If


                Dim insId As Integer
                ' Sélection des équipements
                sqlstr = "SELECT InternalSN, ItemCode, ItemName, ItemGroup, manufSN,InsID FROM OINS WHERE InsID in("
                For itemCount As Integer = 0 To oGrid.Rows.SelectedRows.Count - 1
                    sqlstr = sqlstr & oGrid.DataTable.GetValue(0, oGrid.Rows.SelectedRows.Item(itemCount, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString & ","
                Next
                oREC1.DoQuery(sqlstr.Substring(0, sqlstr.Length - 1) & ")")

                ReDim InsIDArray(oREC1.RecordCount)
                insId = 0

                RentContractDoc.Lines.SetCurrentLine(0)

                While Not oREC1.EoF()
                    ' The InsID is stored in the array in the same order as the contract lines.
                    InsIDArray(insId) = oREC1.Fields.Item("InsID").Value
                    insId = insId + 1
                    RentContractDoc.Lines.InternalSerialNum = oREC1.Fields.Item("InternalSN").Value
                    RentContractDoc.Lines.ItemCode = oREC1.Fields.Item("ItemCode").Value
                    RentContractDoc.Lines.ItemName = oREC1.Fields.Item("ItemName").Value
                    RentContractDoc.Lines.ItemGroup = oREC1.Fields.Item("ItemGroup").Value
                    RentContractDoc.Lines.ManufacturerSerialNum = oREC1.Fields.Item("manufSN").Value
                    ' Passage à l'équipement suivant
                    oREC1.MoveNext()
                    If Not oREC1.EoF Then RentContractDoc.Lines.Add()
                End While

                ' 20130709 : Correction du bug NDI0149 /0017
                ' Le champs U_AUTO_PRELVT du Contrat de location est passé à 0 (pas d'écriture auto du prlvt)
                ' si le terme de paiement du modèle devis est "PRE ENC" 
                '
                ' Modifs 20130524
                If frmAssistantMiseEnService_DevisModele_PeyMethod = "PRE ENC" Then
                    ' Applies when the model quotation's payment method is "PRE ENC"; for the
                    ' ponctuelle form this depends on whatever the module field already holds.
                    RentContractDoc.UserFields.Fields.Item("U_AUTO_PRELVT").Value = "0"
                End If
                ' 
                ' Ajout des champs utilisateurs
                frmAssistantMiseEnService_SetCSUserFields(pFormUID, RentContractDoc)


                ' An existing contract keeps its ContractID. A new one gets its key from
                ' GetNewObjectKey after Add.
                If Not SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("NumDemande").ValueEx = "" Then
                    newContractID = RentContractDoc.ContractID.ToString


                    errCode = RentContractDoc.Update()

                Else
                    ' Création du contrat

                    errCode = RentContractDoc.Add()
                    newContractID = SBOcomp.GetNewObjectKey

                End If

                ' Ajout de l'historique pour le Contrat de location
                oAnnulMiseEnService.addElements(newContractID, clsAnnulation.enTypeElement.ContratDeService)

                If errCode <> 0 Then
                    ' GetLastError replaces errCode with the DI error code reported in the
                    ' message.
                    SBOcomp.GetLastError(errCode, errMsg)
                    SBOTools.SetStatusBarMessage("LocaOne : Impossible de créer le contrat de service ! Err#" & errCode.ToString & ":" & errMsg, , True)

                    ' Annulation des transactions effectuées
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True)
                    oWaiter.Close()
                    Exit Sub
                End If

                ' Gestion Historique CC
                AddHistoCtr(newContractID)

                ' ColNewCS is reached through a cast to the concrete class, chosen by the same
                ' TypeEx that created the tracker.
                Select Case SBOforms.Item(pFormUID).TypeEx
                    Case "IXVINOR_FAssMES"
                        CType(oAnnulMiseEnService, clsAnnulMiseEnServiceLD_FE).ColNewCS.Add(newContractID)
                    Case "IXVINOR_FAssMESP"
                        CType(oAnnulMiseEnService, clsAnnulMiseEnServiceCD_FE).ColNewCS.Add(newContractID)
                    Case "IXVINOR_FAssMESE"
                        CType(oAnnulMiseEnService, clsAnnulMiseEnServiceCE_FE).ColNewCS.Add(newContractID)
                End Select
                ' ET enfin, peupler la liste des équipements affectés (FE créé)
                For itemCount As Integer = 0 To oGrid.Rows.SelectedRows.Count - 1
                    sqlstr = sqlstr & oGrid.DataTable.GetValue(0, oGrid.Rows.SelectedRows.Item(itemCount, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString & ","
                    SBOTools.AddLog("MiseEnService_ValidationFE : Création d'un enregistrement dans IXVINOR_LOCAONE_EVTFE pour " & oGrid.DataTable.GetValue(0, oGrid.Rows.SelectedRows.Item(itemCount, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString, enLogType.InfoTrace)

                    ' Code and Name both come from the numeric maximum of the existing codes plus
                    ' one. With codes '7' and '12' the result is '13', not a string maximum, and
                    ' coalesce turns an empty table into '0'.
                    sqlstr = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) " & _
                             "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), "
                    sqlstr = sqlstr & oGrid.DataTable.GetValue(0, oGrid.Rows.SelectedRows.Item(itemCount, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString & " ,"
                    sqlstr = sqlstr & "'" & StrClean(frmAssistantMiseEnService_CardCode) & "', "
                    ' The date is stored as yyyyMMdd and the time as HHmm, so 14:05 becomes
                    ' '1405'.
                    sqlstr = sqlstr & "'" & Format(Date.Now, "yyyyMMdd") & "',"
                    sqlstr = sqlstr & "'" & Format(Date.Now, "HHmm") & "',"
                    sqlstr = sqlstr & "1,"   'Event N°1 : Mise en evidence du changement
                    ' The five empty strings fill U_Date1 and U_Libelle1 to U_Libelle4, in the
                    ' column order of the INSERT.
                    sqlstr = sqlstr & "'',"
                    sqlstr = sqlstr & "'',"
                    sqlstr = sqlstr & "'',"
                    sqlstr = sqlstr & "'',"
                    sqlstr = sqlstr & "'',"
                    ' Free text values pass through StrClean before being wrapped in quotes.
                    sqlstr = sqlstr & "'" & StrClean(SBOcomp.UserName) & "',"
                    sqlstr = sqlstr & "'" & StrClean(My.Computer.Name) & "',"
                    sqlstr = sqlstr & newContractID.ToString

                    sqlstr = sqlstr & " FROM [@IXVINOR_LOCAONE_EVTFE]"

                    ' The full statement is logged before it runs.
                    SBOTools.AddLog("MiseEnService_ValidationFE : " & sqlstr, enLogType.OtherCodeProbleme)
                    oREC1.DoQuery(sqlstr)

                    ' Called once per inserted row, right after the insert and before the next
                    ' equipment's row.
                    oAnnulMiseEnService.AddLastEvtFE()
                Next

                ' ====================================================================================================
                ' 20130521 : Pour la creation de l'evenement CS dans la table MG2S_LOCAONE_EVTCS pendant la mise en service
                ' ====================================================================================================
                SBOTools.AddLog("MiseEnService_ValidationFE : Création d'un événement dans IXVINOR_LOCAONE_EVTCS", enLogType.InfoTrace)

                ' A single EVTCS event for the contract, using the same max-plus-one key rule and
                ' the same column layout minus U_ContractID at the end.
                sqlstr = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " & _
                         "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & _
                         newContractID.ToString & ", "
                sqlstr = sqlstr & "'" & StrClean(frmAssistantMiseEnService_CardCode) & "', "
                sqlstr = sqlstr & "'" & Format(Date.Now, "yyyyMMdd") & "',"
                sqlstr = sqlstr & "'" & Format(Date.Now, "HHmm") & "',"
                sqlstr = sqlstr & "1,"   'Event N°1 : Mise en evidence du changement
                sqlstr = sqlstr & "'',"
                sqlstr = sqlstr & "'',"
                sqlstr = sqlstr & "'',"
                sqlstr = sqlstr & "'',"
                sqlstr = sqlstr & "'',"
                sqlstr = sqlstr & "'" & StrClean(SBOcomp.UserName) & "',"
                sqlstr = sqlstr & "'" & StrClean(My.Computer.Name) & "'"

                sqlstr = sqlstr & " FROM [@IXVINOR_LOCAONE_EVTCS]"

                SBOTools.AddLog("MiseEnService_ValidationFE : " & sqlstr, enLogType.OtherCodeProbleme)
                oREC1.DoQuery(sqlstr)
                ' Called right after the contract event insert, as with AddLastEvtFE.
                oAnnulMiseEnService.AddLastEvtCS()
                ' Sauvegarde dans FG 20121114
                exitVar = CType(oAnnulMiseEnService, clsAnnulMiseEnService_generic).Save()
                ' FIN Sauvegarde dans FG 20121114
                ' Mise a jour des elements issus de l'Activity
                UpdateActivity(pFormUID, exitVar)

                SBOTools.AddLog("MiseEnService_ValidationFE : Création du contrat effectuée", enLogType.Information)

                SBOTools.AddLog("MiseEnService_ValidationFE : Modification de la date du contrat", enLogType.InfoTrace)

                ' Recuperation du nouveau contrat
                RentContractDoc.GetByKey(newContractID)

                RentContractDoc.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))

                ' Correction de la date de fin des lignes si le contrat de service remonte a la premiere date de fin
                For ligCont As Integer = 0 To RentContractDoc.Lines.Count - 1
                    RentContractDoc.Lines.SetCurrentLine(ligCont)
                    If RentContractDoc.Lines.EndDate > RentContractDoc.EndDate Then
                        RentContractDoc.Lines.EndDate = RentContractDoc.EndDate
                    End If
                Next
                ' Updater le contract
                errCode = RentContractDoc.Update()
                ' A failure here rolls back the contract, the event rows and the equipment
                ' updates, even though the tracker Save and UpdateActivity have already run.
                If errCode <> 0 Then
                    SBOcomp.GetLastError(errCode, errMsg)

                    SBOTools.SetStatusBarMessage("LocaOne : Impossible de modifier la date de fin du contrat de service ! annulation de la mise en service. Err#" & errCode.ToString & ":" & errMsg, , True)
                    ' Annulation des transactions effectuées
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True)
                    oWaiter.Close()
                    Exit Sub
                Else
                    SBOTools.AddLog("MiseEnService_ValidationFE : Modification de la date du contrat effectuée", enLogType.Information)

                End If

                SBOTools.AddLog("MiseEnService_ValidationFE : Ajout d'une extention du contrat dans IXVINOR_ContratService", enLogType.InfoTrace)

                ' Extension row keyed by the contract ID. An existing row is looked up only for a
                ' pre-registered contract; otherwise, or when the lookup fails, Code and Name are
                ' set to the contract ID and the row is added.
                oUT = SBOcomp.UserTables.Item("IXVINOR_ContratService")

                If SBOTools.GetValDataSource(pFormUID, "NumDemande", True) <> "" AndAlso oUT.GetByKey(newContractID) Then
                    isUpDate = True
                Else
                    oUT.Code = newContractID
                    oUT.Name = newContractID
                End If


                '
                ' 26/09/2013 Début 0027
                '

                If oForm.TypeEx = "IXVINOR_FAssMESP" Then
                    ' For the ponctuelle form the alert, frequency, generation day, quotation
                    ' number and series fields are blanked, and only U_FrequUnite and U_TypeDoc
                    ' get fixed values.
                    oUT.UserFields.Fields.Item("U_AlerteTxt").Value = ""

                    oUT.UserFields.Fields.Item("U_AlerteDate").Value = ""

                    oUT.UserFields.Fields.Item("U_FrequQte").Value = ""

                    oUT.UserFields.Fields.Item("U_FrequUnite").Value = "A"
                    oUT.UserFields.Fields.Item("U_JourGen").Value = ""

                    oUT.UserFields.Fields.Item("U_TypeDoc").Value = "F"

                    oUT.UserFields.Fields.Item("U_NumDevis").Value = ""
                    oUT.UserFields.Fields.Item("U_Souche").Value = ""
                Else
                    ' For the other forms every field comes from the assistant's controls, except
                    ' U_NumDevis, which takes the DocNum of the generated model quotation.
                    oUT.UserFields.Fields.Item("U_AlerteTxt").Value = SBOTools.GetValEditText(pFormUID, "tAlerteTex")

                    oUT.UserFields.Fields.Item("U_AlerteDate").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tAlerteDat"))

                    oUT.UserFields.Fields.Item("U_FrequQte").Value = SBOTools.GetValEditText(pFormUID, "tFrequQte")

                    oUT.UserFields.Fields.Item("U_FrequUnite").Value = SBOTools.GetValComboBox(pFormUID, "cFrequUnit")
                    oUT.UserFields.Fields.Item("U_JourGen").Value = SBOTools.GetValEditText(pFormUID, "tJourGen")

                    oUT.UserFields.Fields.Item("U_TypeDoc").Value = SBOTools.GetValComboBox(pFormUID, "cTypeDoc")

                    oUT.UserFields.Fields.Item("U_NumDevis").Value = frmAssistantMiseEnService_DevisModele_DocNum.ToString
                    oUT.UserFields.Fields.Item("U_Souche").Value = SBOTools.GetValComboBox(pFormUID, "cSouche")
                End If
                '
                ' 26/09/2013 Fin 0027
                ' 

                If isUpDate Then
                    ' Update or Add follows isUpDate, so a failed lookup always leads to Add.
                    errCode = oUT.Update()
                Else
                    errCode = oUT.Add()
                End If

                If errCode <> 0 Then
                    SBOTools.SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_ValidationFE : " & SBOcomp.GetLastErrorDescription, , True)

                    ' Annulation des transactions effectuées
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True)
                    SBOTools.AddLog("frmAssistantMiseEnService_ValidationFE : RollBack effectué", enLogType.InfoTransaction)
                    oWaiter.Close()
                    Exit Sub
                Else
                    SBOTools.AddLog("MiseEnService_ValidationFE : Ajout d'une extention du contrat dans IXVINOR_ContratService effectuée", enLogType.Information)
                End If

                ' Commit. Everything after this line runs outside the transaction, so a later
                ' failure cannot undo the commissioning.
                SBOTools.EndTransaction(BoWfTransOpt.wf_Commit, True)
                ' ===============================================================
                ' 20130521 : Passage de la validation du devis modèle à VALIDE
                UpdateDevisModeleContractID(newContractID)
                ' ===============================================================

                'Destruction de le Waiter
                oWaiter.Close()

                ' 20130312 : Proposition d'impression de la location ponctuelle
                ' ou de l'avenant + autorisation de prelevement
                ' et ce, avant la message box de FE Ok

                SBOTools.AddLog("MiseEnService_ValidationFE : Proposition d'impression de document", enLogType.Information)
                ' Parameters are reset first so values from an earlier call do not carry over into
                ' this selection.
                frmSelectionModeleContrat.ResetParam()
                ' Charge le contrat de location
                RentContractDoc.GetByKey(newContractID)

                ' The operation number comes from the tracker after its Save.
                frmSelectionModeleContrat.Operation = CStr(oAnnulMiseEnService.NumOperation)


                ' The ponctuelle form asks one question. The other two forms first offer their
                ' main document, then the debit authorisation: passing True chains it after the
                ' main document, while declining the main document offers the authorisation alone,
                ' with insID set to Nothing.
                Select Case oForm.TypeEx
                    Case "IXVINOR_FAssMESP"  ' CDP
                        If SBOapp.MessageBox("Voulez-vous générer le document ""Contrat de location ponctuelle""?", , "Oui", "Non") = 1 Then
                            SBOTools.AddLog("MiseEnService_ValidationFE : Impression de document (Contrat de location ponctuelle)", enLogType.InfoTrace)
                            ' insID array to find modele
                            frmSelectionModeleContrat.insID = InsIDArray
                            frmSelectionModeleContrat.CardCode = RentContractDoc.CustomerCode
                            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                            frmSelectionModeleContrat.PrefixDoc = "ContratLP"
                            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle de contrat"
                            frmSelectionModeleContrat.ContractID = RentContractDoc.ContractID
                            ' False means the debit authorisation is not proposed after the
                            ' contract document.
                            frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)    ' on passe false --> on ne propose pas l'AP à la suite
                        End If

                    Case "IXVINOR_FAssMES"
                        ' Avenant de mise en service
                        If SBOapp.MessageBox("Voulez-vous générer le(s) document(s) ""Avenant de mise en Service""?", , "Oui", "Non") = 1 Then
                            frmSelectionModeleContrat.insID = InsIDArray
                            frmSelectionModeleContrat.CardCode = RentContractDoc.CustomerCode
                            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                            frmSelectionModeleContrat.PrefixDoc = "Av_MiseEnServ"
                            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                            frmSelectionModeleContrat.ContractID = RentContractDoc.ContractID
                            If SBOapp.MessageBox("Voulez-vous générer le document ""Autorisation de prélèvement""?", , "Oui", "Non") = 1 Then
                                SBOTools.AddLog("MiseEnService_ValidationFE :  Impression de document (Avenant de mise en Service & Autorisation de prélèvement)", enLogType.InfoTrace)

                                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(True)     ' on passe true --> on  propose pour l'autorisation de prélèvent
                            Else
                                SBOTools.AddLog("MiseEnService_ValidationFE :  Impression de document (Avenant de mise en Service)", enLogType.InfoTrace)

                                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                            End If

                        Else
                            ' Autorisation de prélèvement seule
                            If SBOapp.MessageBox("Voulez-vous générer le document ""Autorisation de prélèvement""?", , "Oui", "Non") = 1 Then
                                SBOTools.AddLog("MiseEnService_ValidationFE : Impression de document (Autorisation de prélèvement)", enLogType.InfoTrace)


                                frmSelectionModeleContrat.insID = Nothing
                                frmSelectionModeleContrat.CardCode = RentContractDoc.CustomerCode
                                frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.AutorisationDePrelevement
                                frmSelectionModeleContrat.ContractID = RentContractDoc.ContractID
                                frmSelectionModeleContrat.PrefixDoc = "AutorisPrelev"
                                frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'autorisation de prélèvement"
                                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                            End If
                        End If

                    Case "IXVINOR_FAssMESE"
                        If SBOapp.MessageBox("Voulez-vous générer le(s) document(s) ""Contrat d'entretien""?", , "Oui", "Non") = 1 Then
                            frmSelectionModeleContrat.insID = InsIDArray
                            frmSelectionModeleContrat.CardCode = RentContractDoc.CustomerCode
                            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                            frmSelectionModeleContrat.PrefixDoc = "ContratEnt"
                            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle de contrat"
                            frmSelectionModeleContrat.ContractID = RentContractDoc.ContractID

                            If SBOapp.MessageBox("Voulez-vous générer le document ""Autorisation de prélèvement""?", , "Oui", "Non") = 1 Then
                                SBOTools.AddLog("MiseEnService_ValidationFE :  Impression de document (Contrat d'entretien & Autorisation de prélèvement)", enLogType.InfoTrace)

                                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(True)     ' on passe true --> on  propose pour l'autorisation de prélèvent
                            Else
                                SBOTools.AddLog("MiseEnService_ValidationFE :  Impression de document (Contrat d'entretien)", enLogType.InfoTrace)

                                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                            End If

                        Else
                            ' Autorisation de prélèvement seule
                            If SBOapp.MessageBox("Voulez-vous générer le document ""Autorisation de prélèvement""?", , "Oui", "Non") = 1 Then
                                SBOTools.AddLog("MiseEnService_ValidationFE : Impression de document (Autorisation de prélèvement)", enLogType.InfoTrace)


                                frmSelectionModeleContrat.insID = Nothing
                                frmSelectionModeleContrat.CardCode = RentContractDoc.CustomerCode
                                frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.AutorisationDePrelevement
                                frmSelectionModeleContrat.ContractID = RentContractDoc.ContractID
                                frmSelectionModeleContrat.PrefixDoc = "AutorisPrelev"
                                frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'autorisation de prélèvement"
                                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                            End If
                        End If


                End Select

                ' Runs after the commit and the document prompts. A failure here only changes the
                ' message; the commissioning stays saved.
                If Not SBOTools.CorrectServiceContractNextKey Then
                    SBOTools.SetStatusBarMessage("LocaOne : " & SBOTools.LastErrorString, , True)
                    SBOapp.MessageBox("La mise en service a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.")
                Else
                    SBOTools.SetStatusBarMessage("LocaOne : Mise en service effectuée.")
                    SBOapp.MessageBox("Mise en service effectuée.")
                End If

                SBOTools.AddLog("MiseEnService_ValidationFE : Fermeture de la fenêtre de l'assistant", enLogType.Information)
                ' Closing the assistant happens only on this full success path.
                oForm.Close()

            Catch ex As Exception
                ' Rolls back only when the transaction is still open. An exception after the
                ' commit leaves the committed data in place and the form open.
                If SBOTools.InTransaction Then SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True)
                SBOTools.AddLog("frmAssistantMiseEnService_ValidationFE : RollBack effectué", enLogType.InfoTransaction)
                SBOTools.SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_ValidationFE : " & ex.Message & vbCrLf & ex.StackTrace, BoMessageTime.bmt_Long, True)
                oWaiter.Close()
            End Try
        Else
            ' The "(Err)" tag from CheckSaisie marks an invalid value and is stripped from the
            ' displayed field name; without it the field is reported as empty.
            If ErrAssist.Contains("(Err)") Then
                SBOTools.AddLog("MiseEnService_ValidationFE : Erreur : les champs ne sont pas correctement renseigné", enLogType.InfoTrace)

                SBOapp.MessageBox("Veuillez renseigner une information correcte dans le champ " & ErrAssist.Replace("(Err)", ""))
            Else
                SBOTools.AddLog("MiseEnService_ValidationFE : Erreur : la saisie est incomplète", enLogType.InfoTrace)

                SBOapp.MessageBox("Veuillez renseigner une information dans le champ " & ErrAssist)
            End If
        End If
    End Sub

#End Region

End Module
