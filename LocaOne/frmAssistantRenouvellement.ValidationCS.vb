' Validates the renewal wizard's input, then renews the selected service contract in place inside
' one company transaction. It generates and updates a model quotation, then updates each equipment
' card and its warranty contract. It then rewrites the contract's template, dates, customer,
' remarks, owner and lines, and marks the base contract as renewed. After that it writes one event
' row per equipment card and one per contract, saves the renewal record in eClass, and replaces
' the contract's extension row. Each failing step rolls back, closes the waiting dialog and exits.
' After commit it links the quotation to the contract, offers document printing, corrects the
' service contract key and closes the wizard. Module-level values shared with the other wizard
' methods include the key, the model quotation's DocEntry and DocNum, the customer code, the old
' follow-up value and the operation number.
Imports LorriNo
Imports LorriNo.SBOTools
Imports IXVINOR_Waiter
Imports ObsaTix.Objets
Imports SAPbobsCOM
Imports SAPbouiCOM

Partial Module frmAssistantRenouvellement

    Public Sub frmAssistantRenouvellement_ValidationCS(ByVal pFormUID As String)

        Dim sCardCode As String
        Dim oParentForm As SAPbouiCOM.Form
        Dim oItems As SAPbouiCOM.Items
        Dim oMatrix1 As SAPbouiCOM.Grid
        Dim oMatrix2 As SAPbouiCOM.Grid

        Dim sMsgErr As String = ""
        Dim iErrCode As Int32

        Dim oRS As SAPbobsCOM.Recordset
        Dim oRS2 As Recordset

        Dim oDocuments As SAPbobsCOM.Documents
        Dim oCtr As ServiceContracts
        Dim oTabCtr As ServiceContracts
        Dim lRes As Integer

        Dim iInsId() As Integer
        Dim sQuery As String = ""

        Dim oUserTable As SAPbobsCOM.UserTable

        Dim sUpdatedCtr As String

        Dim iFE As Integer
        Dim iFEOld As Integer

        Dim eClass As clsAnnulRenouvellementLD_CS

        Dim sCheckMsg As String

        ' Starts as an empty array with upper bound -1. It is only refilled once the selected
        ' equipment IDs have been read, and is then handed to the document selection form.
        ReDim iInsId(-1)
        Dim bCoherence As Boolean = False

        Dim oCEDs As CustomerEquipmentCards
        Dim iIdx As Integer

        Dim frmAreatmentDialog As clsWaiter

        frmAreatmentDialog = New IXVINOR_Waiter.clsWaiter
        oParentForm = SBOforms.Item(pFormUID)
        oItems = oParentForm.Items
        ' gSelection lists contracts; column 0 of its selected row is the contract ID that gets
        ' renewed. gSelFE has one row per equipment card: column 0 is the new card's InsID and
        ' "Ancien équipement" is the card it replaces.
        oMatrix1 = CType(oItems.Item("gSelection").Specific, SAPbouiCOM.Grid)
        oMatrix2 = CType(oItems.Item("gSelFE").Specific, SAPbouiCOM.Grid)

        ' Only IXVINOR_FAssREND gets an eClass. Any other form type stops here, before the waiter
        ' and the transaction.
        Select Case oParentForm.TypeEx
            Case "IXVINOR_FAssREND"
                AddLog("Renouvellement_ValidationCS : Debut (Longue durée)", 3)
                eClass = New clsAnnulRenouvellementLD_CS
                eClass.IsDealRenew = True
            Case Else
                SBOapp.MessageBox("Validation actuellement impossible : Validation depuis un contrat de service non implémentée")
                Exit Sub
        End Select

        ' A Nothing key means the wizard state is not usable, so nothing is written and no
        ' transaction is opened.
        If frmAssistantRenouvellement_Key Is Nothing Then
            SBOapp.MessageBox("Une erreur est survenue, veuillez relancer l'assistant")
            Exit Sub
        End If

        AddLog("Renouvellement_ValidationCS : Verification de la saisie", 4)
        ' An empty return means the input passed the checks. Otherwise the return names the faulty
        ' field and may carry an "(Err)" tag, which the Else branch at the end handles.
        sCheckMsg = frmAssistantRenouvellement_CheckSaisie(pFormUID)

        If sCheckMsg = String.Empty Then
            Try
                ' The waiting dialog is shown only once the checks pass. Every exit path below,
                ' the Catch included, closes it again.
                frmAreatmentDialog.Show("Traitement en cours..." & vbCrLf & "Merci de bien vouloir patienter...", "CC")
                ' Everything from here to the commit belongs to one transaction. Each failing step
                ' therefore ends with a rollback, so earlier writes such as the quotation update
                ' are undone too.
                StartTransaction()
                oRS = CType(SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
                oRS2 = CType(SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)

                oCEDs = CType(SBOcomp.GetBusinessObject(BoObjectTypes.oCustomerEquipmentCards), CustomerEquipmentCards)

                oTabCtr = CType(SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts), SAPbobsCOM.ServiceContracts)

                Dim i As Integer
                ' The first selected row in row order is used. Its contract ID is the one reloaded
                ' and updated below, so the renewal keeps the same contract number instead of
                ' adding a new contract.
                i = CInt(oMatrix1.DataTable.GetValue(0, oMatrix1.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)).ToString)

                eClass.UpdatedContractID = CStr(i)

                ' After quotation generation, sCardCode becomes the quotation's ship-to code, or
                ' Nothing when the quotation or that code is missing. It is passed on to
                ' ModifFEetGarantie for every equipment row.
                If SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssREND" Or SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssREN" Or SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssRENE" Then
                    If frmAssistantRenouvellement_GenereDevisModele(pFormUID) = False Then
                        AddLog("Renouvellement_ValidationCS : Abandon du renouvellement suite à un échec de la génération du devis", 1)
                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        frmAreatmentDialog.Close()
                        Exit Sub
                    End If

                    'Chargement du devis modèle depuis son Docentry trouvé lors de la génération
                    AddLog("Renouvellement_ValidationCS : Mise à jour du devis modèle", 4)
                    ' The DocEntry read here is the module-level value available right after
                    ' GenereDevisModele returns. It is concatenated as a number, and the query
                    ' also fetches the ship-to code.
                    oRS.DoQuery("select OQUT.DocEntry as 'docEntry', OQUT.shipToCode as 'agence' from OQUT where DocEntry=" & frmAssistantRenouvellement_DevisModele_DocEntry.ToString)
                    If oRS.EoF = False Then
                        oDocuments = CType(SBOcomp.GetBusinessObject(BoObjectTypes.oQuotations), SAPbobsCOM.Documents)
                        If oDocuments.GetByKey(oRS.Fields.Item("DocEntry").Value.ToString) Then

                            ' Sauvegarde du docentry du devis modèle dans la classe de renouvellement en cours
                            eClass.DevisModele = oRS.Fields.Item("DocEntry").Value.ToString
                            ' Sauvegarde du champ Chantier du devis modèle dans la classe de renouvellement en cours
                            eClass.Chantier = oDocuments.UserFields.Fields.Item("U_IXVINOR_Chantier").Value
                            'Modif du contenu du devis modèle : Chantier et agence
                            oDocuments.UserFields.Fields.Item("U_IXVINOR_Chantier").Value = CType(oItems.Item("tNom").Specific, EditText).Value.ToString
                            ' Both the document date and the due date are set to the current date
                            ' and time before the update.
                            oDocuments.DocDate = Now()
                            oDocuments.DocDueDate = Now()
                            If oDocuments.Update <> 0 Then
                                SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_ValidationCS : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                                AddLog("frmAssistantRenouvellement_ValidationCS : RollBack effectué", 3)
                                frmAreatmentDialog.Close()
                                Exit Sub
                            End If
                            AddLog("Renouvellement_ValidationCS : Mise à jour du devis modèle effectuée", 5)
                        Else
                            ' An unreachable quotation only shows a status message; no rollback
                            ' happens here. Processing continues, and sCardCode is still taken
                            ' from the query result.
                            SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_ValidationCS : Impossible de modifier le devis modèles : Devis inaccessible", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        End If
                        If oRS.Fields.Item("agence").Value.ToString <> "" Then
                            sCardCode = oRS.Fields.Item("agence").Value.ToString
                        Else
                            sCardCode = Nothing
                        End If
                    Else
                        sCardCode = Nothing
                    End If
                Else
                    sCardCode = ""
                End If


                If oParentForm.TypeEx = "IXVINOR_FAssREND" Then
                    'Modification des FE et des contrats de garanties de la LD
                    For iLigne As Int32 = 0 To oMatrix2.Rows.Count - 1
                        ' GetValue returns an Object that is converted implicitly to Integer, for
                        ' both the old and the new card ID.
                        iFEOld = oMatrix2.DataTable.GetValue("Ancien équipement", iLigne)
                        iFE = oMatrix2.DataTable.GetValue(0, iLigne)

                        ' The first row that fails stops the loop, and the whole transaction is
                        ' rolled back. The status text comes from LastErrorString and
                        ' LastErrorSource, which ModifFEetGarantie is expected to have filled.
                        If ModifFEetGarantie(pFormUID, iFE, sCardCode, eClass, iFEOld) = False Then
                            SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_ValidationCS : " & LastErrorString & " (source=" & LastErrorSource & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            AddLog("frmAssistantRenouvellement_ValidationCS : RollBack effectué", 3)
                            frmAreatmentDialog.Close()
                            Exit Sub
                        Else
                            AddLog("Renouvellement_ValidationCS : Mise à jour de la FE et du contrat de garantie effectuée", 5)
                        End If
                    Next
                End If

                ' On change le status, type, titre et commentaire du nouveau contrat
                AddLog("Renouvellement_ValidationCS : Mise à jour du contrat de location", 4)
                ' On charge le contrat d'origine
                oCtr = CType(SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts), SAPbobsCOM.ServiceContracts)
                ' The contract is reloaded by the same ID i that was read from gSelection.
                If oCtr.GetByKey(i) = False Then
                    '' On l'a perdu !
                    SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_ValidationCS : Impossible d'accéder au contrat de service à mettre à jour", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    AddLog("frmAssistantRenouvellement_ValidationCS : RollBack effectué", 3)
                    frmAreatmentDialog.Close()
                    Exit Sub
                End If

                ' Called before any property of oCtr is changed, so whatever it reads reflects the
                ' contract as it is stored before renewal.
                eClass.SaveInfoCS(oCtr)

                oCtr.ContractTemplate = GetValDataSource(pFormUID, "ModeleCon", True)
                oCtr.ServiceType = BoServiceTypes.st_Regular

                ' BaseContractID is the contract being renewed (NumContrat). UpdatedContractID,
                ' set earlier from i, is the contract being rewritten.
                eClass.BaseContractID = GetValDataSource(pFormUID, "NumContrat", True)

                eClass.AncienSuiviRen = frmAssistantRenouvellement_AncienSuiviRen

                ' For example, NumContrat 120 and remarks "x" give "Renouvellement du contrat
                ' n°120", a carriage return, then "x".
                oCtr.Remarks = "Renouvellement du contrat n°" & GetValDataSource(pFormUID, "NumContrat", True) & vbCr & GetValDataSource(pFormUID, "Remarques", True)
                oCtr.Status = BoSvcContractStatus.scs_Approved
                oCtr.ContractType = BoContractTypes.ct_SerialNumber
                oCtr.StartDate = DStr2Date(GetValEditText(pFormUID, "tDateDeb"))
                oCtr.EndDate = DStr2Date(GetValEditText(pFormUID, "tDateFIN"))

                ' The same end date from tDateFIN goes into the header and into both user date
                ' fields.
                oCtr.UserFields.Fields.Item("U_IXVINOR_FININIT").Value = DStr2Date(GetValEditText(pFormUID, "tDateFIN"))
                oCtr.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = DStr2Date(GetValEditText(pFormUID, "tDateFIN"))

                oCtr.CustomerCode = GetValDataSource(pFormUID, "Client", True)
                oCtr.UserFields.Fields.Item("U_IXVINOR_TermEchu").Value = GetValDataSource(pFormUID, "TermEchu", True)

                'Modification du RIB et du RUM
                Call SaveRIBData(oCtr, GetValDataSource(pFormUID, "RIB", True), GetValDataSource(pFormUID, "RUM", True))

                oCtr.UserFields.Fields.Item("U_TypeLoc").Value = GetValDataSource(pFormUID, "TypeLoc", True)
                ' When no value is selected, or the selected value is 0, the stored owner is kept
                ' unchanged.
                If CType(oItems.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected IsNot Nothing AndAlso CType(oItems.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected.Value <> 0 Then
                    oCtr.Owner = CType(oItems.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected.Value
                End If

                If oParentForm.TypeEx = "IXVINOR_FAssRENE" Then
                    AddLog("Renouvellement_ValidationCS : Ajout des FE au contrat d'entretien", 4)
                Else
                    AddLog("Renouvellement_ValidationCS : Ajout des FE au contrat de location", 4)
                End If
                ' Pour chaque ligne du contrat...
                For l As Int32 = 0 To oCtr.Lines.Count - 1

                    ' On choisit la ligne
                    oCtr.Lines.SetCurrentLine(l)
                    ' On change la date de fin
                    oCtr.Lines.EndDate = oCtr.EndDate
                    oCtr.Lines.StartDate = oCtr.StartDate
                    ' Fin de la manip
                Next

                ' Ajout des futurs numéros de série
                sQuery = "SELECT InternalSN, ItemCode, ItemName, ItemGroup, manufSN,InsID FROM OINS WHERE InsID in("
                For x As Int32 = 0 To oMatrix2.Rows.Count - 1
                    'Nouvelle FE
                    sQuery &= oMatrix2.DataTable.GetValue(0, x).ToString & ","
                Next
                oRS.DoQuery(sQuery.Substring(0, sQuery.Length - 1) & ")")

                ' iInsId collects the InsID of each card found, in query order.
                ReDim iInsId(oRS.RecordCount)
                iIdx = 0
                While oRS.EoF = False
                    iInsId(iIdx) = oRS.Fields.Item("InsID").Value
                    iIdx = iIdx + 1
                    oRS.MoveNext()
                End While

                AddLog("Renouvellement_ValidationCS : Mise à jour du contrat", 4)
                ' Sauvegarde du nouveau contrat
                lRes = oCtr.Update
                AddLog("Renouvellement_ValidationCS : Récupération du numéro du nouveau contrat", 5)
                ' On récupère le numéro du contrat créé   
                sUpdatedCtr = CStr(i)

                If lRes <> 0 Then
                    SBOcomp.GetLastError(iErrCode, sMsgErr)
                    SetStatusBarMessage("LocaOne : Impossible de modifier le contrat de service ! Err#" & iErrCode.ToString & ":" & sMsgErr, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    frmAreatmentDialog.Close()
                    Exit Sub
                End If

                AddLog("Renouvellement_ValidationCS : Mise à jour du contrat réussie", 5)
                AddLog("Renouvellement_ValidationCS : Mise à jour du contrat renouvellé", 4)

                'Suppression de l'ancien suivi du renouvellement mis lors du clonage du contrat
                sQuery = "UPDATE OCTR SET U_IXVINOR_CTRREN=" & sUpdatedCtr.ToString & ", U_IXVINOR_SUIVIREN='-'" & " WHERE ContractID='" & StrClean(GetValDataSource(pFormUID, "NumContrat", True).ToString) & "'"

                AddLog("Renouvellement_ValidationCS : " & sQuery, 6)
                oRS.DoQuery(sQuery)

                If oParentForm.TypeEx = "IXVINOR_FAssREND" Then
                    ' For the deal form type, the old contract is closed next. A failure here
                    ' rolls back the whole renewal.
                    If frmAssistantRenouvellement_CloseOldContrat_ISS_DEAL(pFormUID, sUpdatedCtr, eClass) = False Then
                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        AddLog("frmAssistantRenouvellement_ValidationCS : RollBack effectué", 3)
                        frmAreatmentDialog.Close()
                        Exit Sub
                    Else
                        AddLog("Renouvellement_ValidationCS : Rupture de l'ancien contrat effectuée", 5)
                    End If
                End If

                'We add the last event in table IXVINOR_LOCAONE_EVTFE
                For iLigne As Int32 = 0 To oMatrix2.Rows.Count - 1
                    AddLog("Renouvellement_ValidationCS : Création d'un enregistrement dans IXVINOR_LOCAONE_EVTFE pour " & oMatrix2.DataTable.GetValue(0, iLigne).ToString, 4)
                    ' INSERT ... SELECT computes the next code as max(code)+1 over the table, or 0
                    ' when it is empty, and uses it for both Code and Name. With codes 0 to 41 the
                    ' new code is 42. Each row in the loop sees the row inserted just before it.
                    sQuery = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) " _
                             & "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " _
                             & "cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), "

                    sQuery &= oMatrix2.DataTable.GetValue(0, iLigne).ToString & " ,"
                    sQuery &= "'" & StrClean(frmAssistantRenouvellement_CardCode) & "', "
                    sQuery &= "'" & Format(Date.Now, "yyyyMMdd") & "',"
                    sQuery &= "'" & Format(Date.Now, "HHmm") & "',"
                    ' Nature 11 is written here; Date1 and all four Libelle fields are left empty,
                    ' and the user name, machine name and contract ID close the value list.
                    sQuery &= "11,"
                    sQuery &= "'',"
                    sQuery &= "'',"
                    sQuery &= "'',"
                    sQuery &= "'',"
                    sQuery &= "'',"
                    sQuery &= "'" & StrClean(SBOcomp.UserName) & "',"
                    sQuery &= "'" & StrClean(My.Computer.Name) & "',"
                    sQuery &= sUpdatedCtr.ToString
                    sQuery &= " FROM [@IXVINOR_LOCAONE_EVTFE]"
                    AddLog("Renouvellement_ValidationCS : " & sQuery, 6)
                    oRS.DoQuery(sQuery)

                    ' Called once per inserted equipment event, so eClass holds one entry per
                    ' gSelFE row.
                    eClass.AddLastEvtFE()
                Next

                'We add the last event in table IXVINOR_LOCAONE_EVTCS
                AddLog("Renouvellement_ValidationCS : Création d'un événement dans IXVINOR_LOCAONE_EVTCS", 4)
                ' The contract event uses the same max+1 code scheme on its own table. Unlike the
                ' equipment events, Libelle1 carries the base contract number.
                sQuery = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " & _
                         "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & _
                         "cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & sUpdatedCtr.ToString & ", "
                sQuery &= "'" & StrClean(frmAssistantRenouvellement_CardCode) & "', "
                sQuery &= "'" & Format(Date.Now, "yyyyMMdd") & "',"
                sQuery &= "'" & Format(Date.Now, "HHmm") & "',"
                sQuery &= "11,"
                sQuery &= "'',"
                sQuery &= "'" & StrClean(GetValDataSource(pFormUID, "NumContrat", True)) & "',"
                sQuery &= "'',"
                sQuery &= "'',"
                sQuery &= "'',"

                sQuery &= "'" & StrClean(SBOcomp.UserName) & "',"
                sQuery &= "'" & StrClean(My.Computer.Name) & "'"
                sQuery &= " FROM [@IXVINOR_LOCAONE_EVTCS]"
                AddLog("Renouvellement_ValidationCS : " & sQuery, 6)
                oRS.DoQuery(sQuery)

                eClass.AddLastEvtCS()

                ' Saved after the events, which the record must hold to cancel them.
                ' Save returns the operation number, which is used by UpdateActivity.
                ' eClass.NumOperation is later handed to frmSelectionModeleContrat.
                frmAssistantRenouvellement_NumOp = eClass.Save

                ' UpdateActivity receives the operation number returned by Save.
                Call UpdateActivity(pFormUID, frmAssistantRenouvellement_NumOp)

                AddLog("Renouvellement_ValidationCS : Modification du contrat effectuée", 5)
                AddLog("Renouvellement_ValidationCS : Modification de la date du contrat", 4)

                ' The contract is reloaded after the first Update, so the second Update starts
                ' from the stored values.
                oCtr.GetByKey(sUpdatedCtr)

                If oParentForm.TypeEx = "IXVINOR_FAssREND" Then
                    ' Both durations come from the deal row whose Code is the TypeEng value; a
                    ' null value reads as 0.
                    Dim iDureeContrat As Int32 = GetSelect("Select isnull(U_DureeTotale, 0) FROM [@IXVINOR_DEALFE] where Code = '" & StrClean(CType(CType(SBOforms.Item(pFormUID), SAPbouiCOM.Form).DataSources.UserDataSources.Item("TypeEng"), UserDataSource).ValueEx) & "'")
                    Dim iDureeInitiale As Int32 = GetSelect("Select isnull(U_DureeInitiale, 0) FROM [@IXVINOR_DEALFE] where Code = '" & StrClean(CType(CType(SBOforms.Item(pFormUID), SAPbouiCOM.Form).DataSources.UserDataSources.Item("TypeEng"), UserDataSource).ValueEx) & "'")
                    Dim iNewDureeM As Int32 = CType(CType(SBOforms.Item(pFormUID), SAPbouiCOM.Form).DataSources.UserDataSources.Item("Duree"), UserDataSource).Value

                    Dim iNewDureeMFerm As Int32 = iNewDureeM

                    ' When the billed months plus the new months exceed the total, the firm part
                    ' is capped. For example, total 60, billed 40 and new 24 give 64 > 60, so firm
                    ' = 20: "24 mois dont 20 mois fermes". With new 12, 52 <= 60 gives "12 mois
                    ' fermes".
                    If (xVal(CType(CType(SBOforms.Item(pFormUID), SAPbouiCOM.Form).DataSources.UserDataSources.Item("DureeFact"), UserDataSource).Value) + iNewDureeM) > iDureeContrat Then
                        iNewDureeMFerm = iDureeContrat - xVal(CType(CType(SBOforms.Item(pFormUID), SAPbouiCOM.Form).DataSources.UserDataSources.Item("DureeFact"), UserDataSource).Value)
                        oCtr.Description = "Location full service " & iNewDureeM.ToString & " mois dont " & iNewDureeMFerm.ToString & " mois fermes (Renouvellement)"
                    Else
                        oCtr.Description = "Location full service " & iNewDureeM.ToString & " mois fermes (Renouvellement)"
                    End If
                End If
                ' The end date is applied again to the header and to every line before the second
                ' Update; start dates are not touched here.
                oCtr.EndDate = DStr2Date(GetValEditText(pFormUID, "tDateFIN"))

                For y As Int32 = 0 To oCtr.Lines.Count - 1
                    oCtr.Lines.SetCurrentLine(y)
                    oCtr.Lines.EndDate = oCtr.EndDate
                Next

                lRes = oCtr.Update
                If lRes <> 0 Then
                    SBOcomp.GetLastError(iErrCode, sMsgErr)
                    SetStatusBarMessage("LocaOne : Impossible de modifier la date de fin du contrat de service ! annulation du renouvellement. Err#" & iErrCode.ToString & ":" & sMsgErr, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    frmAreatmentDialog.Close()
                    Exit Sub
                End If
                AddLog("Renouvellement_ValidationCS : Modification de la date du contrat effectuée", 5)
                AddLog("Renouvellement_ValidationCS : Ajout d'une extention du contrat dans IXVINOR_ContratService", 4)

                'We look if we find a active devis for the ctr renouvelle
                eClass.DevisModeleOfUpdatedCtr = GetSelect("SELECT DocNum from OQUT where DocNum in (Select U_NumDevis from [@IXVINOR_CONTRATSERVICE] where Code = '" & sUpdatedCtr.ToString & "')")

                'If devis open, we close it
                If eClass.DevisModeleOfUpdatedCtr <> "" Then frmDevis.CloseDevis(eClass.DevisModeleOfUpdatedCtr)

                ' Sauvegarde des données complémentaires
                oRS.DoQuery("DELETE FROM [@IXVINOR_CONTRATSERVICE] where Code = '" & sUpdatedCtr.ToString & "'")
                oUserTable = SBOcomp.UserTables.Item("IXVINOR_ContratService")
                oUserTable.Code = sUpdatedCtr
                oUserTable.Name = sUpdatedCtr

                oUserTable.UserFields.Fields.Item("U_AlerteTxt").Value = GetValEditText(pFormUID, "tAlerteTex")
                oUserTable.UserFields.Fields.Item("U_AlerteDate").Value = DStr2Date(GetValEditText(pFormUID, "tAlerteDat"))
                oUserTable.UserFields.Fields.Item("U_FrequQte").Value = GetValEditText(pFormUID, "tFrequQte")
                oUserTable.UserFields.Fields.Item("U_FrequUnite").Value = GetValComboBox(pFormUID, "cFrequUnit")
                oUserTable.UserFields.Fields.Item("U_JourGen").Value = GetValEditText(pFormUID, "tJourGen")
                oUserTable.UserFields.Fields.Item("U_TypeDoc").Value = GetValComboBox(pFormUID, "cTypeDoc")
                ' Stores the DocNum of the newly generated model quotation, which replaces the one
                ' closed above.
                oUserTable.UserFields.Fields.Item("U_NumDevis").Value = frmAssistantRenouvellement_DevisModele_DocNum.ToString
                oUserTable.UserFields.Fields.Item("U_Souche").Value = GetValComboBox(pFormUID, "cSouche")

                lRes = oUserTable.Add
                If lRes <> 0 Then
                    SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_ValidationCS : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    AddLog("frmAssistantRenouvellement_ValidationCS : RollBack effectué", 3)
                    frmAreatmentDialog.Close()
                    Exit Sub
                End If
                AddLog("Renouvellement_ValidationCS : Ajout d'une extention du contrat dans IXVINOR_ContratService effectuée", 5)

                ' After the commit the renewal stands. Nothing below can roll it back, and the
                ' Catch only rolls back while a transaction is still open.
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

                frmAreatmentDialog.Close()

                ' Runs outside the transaction, once the contract and its extension row have been
                ' committed.
                Call UpdateDevisModeleContractID(sUpdatedCtr)

                AddLog("Renouvellement_ValidationCS : Proposition d'impression de document", 5)
                ' ResetParam clears the selection form's settings before this renewal's values are
                ' set.
                frmSelectionModeleContrat.ResetParam()

                oCtr.GetByKey(sUpdatedCtr)
                frmSelectionModeleContrat.Operation = eClass.NumOperation

                Select Case oParentForm.TypeEx
                    Case "IXVINOR_FAssREN", "IXVINOR_FAssREND"
                        ' Answering "Oui" (1) prepares the amendment. The second question decides
                        ' whether the direct debit authorisation is loaded with it, passing True
                        ' to Load. When the amendment is declined, only the authorisation can be
                        ' chosen, with no equipment IDs.
                        If SBOapp.MessageBox("Voulez-vous générer le(s) document(s) ""Avenant de renouvellement""?", 1, "Oui", "Non") = 1 Then
                            ' On paramètre et on lance le choix du modèle (Avenant)
                            frmSelectionModeleContrat.insID = iInsId
                            frmSelectionModeleContrat.CardCode = oCtr.CustomerCode
                            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                            frmSelectionModeleContrat.PrefixDoc = "Av_Renouv"
                            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                            frmSelectionModeleContrat.ContractID = oCtr.ContractID
                            ' On propose d'éditer/imprimer les autorisations de prélèvement
                            If SBOapp.MessageBox("Voulez-vous générer le document ""Autorisation de prélèvement""?", 1, "Oui", "Non") = 1 Then
                                AddLog("MiseEnService_ValidationFE :  Impression de document (Avenant de renouvellement & Autorisation de prélèvement)", 4)
                                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(True)
                            Else
                                AddLog("MiseEnService_ValidationFE :  Impression de document (Avenant de renouvellement)", 4)
                                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                            End If
                        Else
                            ' On propose d'éditer/imprimer les autorisations de prélèvement
                            If SBOapp.MessageBox("Voulez-vous générer le document ""Autorisation de prélèvement""?", 1, "Oui", "Non") = 1 Then
                                AddLog("MiseEnService_ValidationFE : Impression de document (Autorisation de prélèvement)", 4)
                                frmSelectionModeleContrat.insID = Nothing
                                frmSelectionModeleContrat.CardCode = oCtr.CustomerCode
                                frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.AutorisationDePrelevement
                                frmSelectionModeleContrat.ContractID = oCtr.ContractID
                                frmSelectionModeleContrat.PrefixDoc = "AutorisPrelev"
                                frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'autorisation de prélèvement"
                                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                            End If
                        End If

                End Select

                ' Runs after the commit. A failure only warns the user and does not undo the
                ' renewal.
                If SBOTools.CorrectServiceContractNextKey() = False Then
                    SetStatusBarMessage("LocaOne : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    SBOapp.MessageBox("Le renouvellement a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.")
                Else
                    SetStatusBarMessage("LocaOne : Renouvellement effectuée.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    SBOapp.MessageBox("Renouvellement effectuée.")
                End If

                AddLog("Renouvellement_ValidationCS : Fermeture de la fenêtre de l'assistant", 5)
                ' The wizard closes only on this success path; the failure paths leave it open.
                oParentForm.Close()

            Catch ex As Exception
                If SBOTools.InTransaction Then EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                AddLog("frmAssistantRenouvellement_ValidationCS : RollBack effectué", 3)
                SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_ValidationCS : " & ex.Message & vbCrLf & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                frmAreatmentDialog.Close()
            End Try
        Else
            ' An "(Err)" tag means the field holds an incorrect value rather than none; the tag is
            ' removed before the field name is shown.
            If sCheckMsg.Contains("(Err)") Then
                AddLog("Renouvellement_ValidationCS : Erreur : les champs ne sont pas correctement renseigné", 4)
                ' Ceci est un message d'erreur à afficher avec le champ prob : (Err)...
                SBOapp.MessageBox("Veuillez renseigner une information correcte dans le champ " & sCheckMsg.Replace("(Err)", ""))
            Else
                AddLog("Renouvellement_ValidationCS : Erreur : la saisie est incomplète", 4)
                SBOapp.MessageBox("Veuillez renseigner une information dans le champ " & sCheckMsg)
            End If
        End If

    End Sub
End Module
