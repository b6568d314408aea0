' Validates the renewal wizard's input and then, inside one company transaction, updates a
' template quotation, updates each chosen equipment card and its warranty contract, creates a new
' approved service contract from the selected cards, links the source contract to it, writes card
' and contract events, saves a renewal record built in a clsAnnulRenouvellementLD_FE object, and
' adds an alert row. Each failing step rolls the transaction back, closes the waiter and leaves
' with the form still open. The commit comes only after the alert row is added. After that, the
' quotation is linked to the new contract, document generation may be offered, and the contract
' key correction runs. The form type chooses the branches, and the deal renewal type is the only
' one that reads gSelFE and closes the old commitment contract.
Imports LorriNo
Imports ObsaTix.Objets

Partial Module frmAssistantRenouvellement
    ''' <summary>
    ''' pFormUID must name an open wizard form with the grids gSelection and gSelFE. The input check
    ''' runs first, and the transaction is opened only when that check returns an empty string.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_ValidationFE(ByVal pFormUID As String)

        Dim CS As SAPbobsCOM.ServiceContracts
        Dim oGrid As SAPbouiCOM.Grid
        Dim oGridFE As SAPbouiCOM.Grid
        Dim lRetCode As Integer
        Dim listeFE() As Integer
        Dim newCS As String
        Dim SCNew As SAPbobsCOM.ServiceContracts
        Dim SCinit As SAPbobsCOM.CustomerEquipmentCards
        Dim sSQL As String = ""
        Dim lErrCode As Integer
        Dim oForm As SAPbouiCOM.Form
        Dim oItems As SAPbouiCOM.Items
        Dim sErrMsg As String = ""
        Dim bIsSelected As Boolean
        ' listeFE gathers the card ids placed on the new contract and is later handed to the
        ' document selection form. It starts as an empty array so that it is defined on every
        ' path.
        ReDim listeFE(-1)
        Dim AgenceCode As String
        Dim sCheckSaisie As String

        bIsSelected = False
        Dim oRecordSet As SAPbobsCOM.Recordset
        Dim oRecordSet2 As SAPbobsCOM.Recordset


        'Waiter simulation
        Dim oWait As New MG2S_Waiter.clsWaiter

        oForm = SBOforms.Item(pFormUID)
        oItems = oForm.Items
        oGrid = oItems.Item("gSelection").Specific
        ' The selected rows of gSelection drive the contract lines and the card events. gSelFE is
        ' read only for the deal renewal, where each of its rows pairs a replaced card with a new
        ' one.
        oGridFE = oItems.Item("gSelFE").Specific

        Dim oAR As clsAnnulRenouvellementLD_FE

        ' All three form types use the long-duration handler. Only the deal renewal sets IsDealRenew.
        Select Case oForm.TypeEx

            Case "IXVINOR_FAssREN", "IXVINOR_FAssRENE"

                SBOTools.AddLog("Renouvellement_ValidationFE : Debut (Longue durée)", SBOTools.enumAlertLevel.Information)
                oAR = New clsAnnulRenouvellementLD_FE

            Case "IXVINOR_FAssREND"
                SBOTools.AddLog("Renouvellement_ValidationFE : Debut (Longue durée)", SBOTools.enumAlertLevel.Information)
                oAR = New clsAnnulRenouvellementLD_FE
                oAR.IsDealRenew = True

        End Select


        'Vérification que l'instance de la class frmAssistantRenouvellement est existante
        If frmAssistantRenouvellement_Key Is Nothing Then

            ' This check runs before any transaction is opened, so leaving here needs no rollback.
            SBOapp.MessageBox("Une erreur est survenue, veuillez relancer l'assistant", 1, "Ok", "", "")

            Exit Sub

        End If


        'Exécuter une vérification de la saisie de l'utilisateur avant validation
        SBOTools.AddLog("Renouvellement_ValidationFE : Verification de la saisie", SBOTools.enumAlertLevel.Debug)

        'Vérifie la saisie de l'utilisateur au préalable
        sCheckSaisie = frmAssistantRenouvellement_CheckSaisie(pFormUID)

        ' An empty result means the input passed. A non-empty result names a field and is handled
        ' at the labels at the end of the method.
        If sCheckSaisie = String.Empty Then

            Try
                'Waiter Start......
                oWait.Show("Traitement en cours..." & vbCrLf & "Merci de bien vouloir patienter...", "CC")

                ' Every later failure path must end this transaction with a rollback before it
                ' exits. The catch block rolls back only when a transaction is still open.
                SBOTools.StartTransaction()

                oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                'DocEntry du devis de location
                Dim lDocEntry As Integer

                oRecordSet2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                SCinit = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
                SCNew = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

                'Ne pas mettre à jour le contrat ou la FE lors du renouvellement d'avenant de Livraison
                If SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssREND" Or SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssREN" Or SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssRENE" Then

                    'Générer le devis modèle sauf si c'est pour un avenant de livraison
                    If frmAssistantRenouvellement_GenereDevisModele(pFormUID) = False Then

                        'Annuler la générarion dans le cas ou le deivs n'a pas pu être générer.
                        SBOTools.AddLog("Renouvellement_ValidationFE : Abandon du renouvellement suite à un échec de la génération du devis", SBOTools.enumAlertLevel.Error)
                        ' Rolling back here undoes whatever the quotation generation wrote inside
                        ' the transaction.
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")

                        'Waiter Stop
                        oWait.Close()

                        Exit Sub

                    End If


                    'Mise à jour du devis modèle
                    'Champ Chantier et Date
                    SBOTools.AddLog("Renouvellement_ValidationFE : Mise à jour du devis modèle", SBOTools.enumAlertLevel.Debug)

                    ' Reads the template quotation by the module-level DevisModele_DocEntry. Its
                    ' ship-to code becomes the agency code passed to every card update.
                    oRecordSet.DoQuery("select OQUT.DocEntry as 'docEntry', OQUT.shipToCode as 'agence' from OQUT where DocEntry=" & frmAssistantRenouvellement_DevisModele_DocEntry.ToString)

                    If oRecordSet.EoF = False Then

                        'Récupérer le devis modèle
                        Dim oDoc As SAPbobsCOM.Documents

                        oDoc = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)

                        lDocEntry = oRecordSet.Fields.Item("DocEntry").Value.ToString()

                        If oDoc.GetByKey(lDocEntry) Then

                            ' The renewal record keeps the quotation key and the site value it had
                            ' before, because that value is overwritten from the tNom field.
                            oAR.DevisModele = oRecordSet.Fields.Item("DocEntry").Value.ToString
                            oAR.Chantier = oDoc.UserFields.Fields.Item("U_IXVINOR_Chantier").Value

                            'Renseigner le champ chantier
                            oDoc.UserFields.Fields.Item("U_IXVINOR_Chantier").Value = CType(oItems.Item("tNom").Specific, SAPbouiCOM.EditText).Value.ToString

                            'Mettre la date de doc et la date d'écheance à la date du jour.
                            oDoc.DocDate = Now
                            ' Both dates are set to the current moment, so the template quotation
                            ' carries the renewal day.
                            oDoc.DocDueDate = Now

                            ' A failed quotation update aborts the whole renewal, including the
                            ' quotation generation done above.
                            If oDoc.Update() <> 0 Then

                                SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_ValidationFE : " & SBOcomp.GetLastErrorDescription(), CType(5, SAPbouiCOM.BoMessageTime), True)
                                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                                SBOTools.AddLog("frmAssistantRenouvellement_ValidationFE : RollBack effectué", SBOTools.enumAlertLevel.Information)

                                'Waiter Stop
                                oWait.Close()

                                Exit Sub

                            Else

                                SBOTools.AddLog("Renouvellement_ValidationFE : Mise à jour du devis modèle effectuée", SBOTools.enumAlertLevel.Trace)

                            End If

                        Else

                            ' A quotation that cannot be loaded only raises a status message. The
                            ' renewal goes on, and the agency is still taken from the query row.
                            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_ValidationFE : Impossible de modifier le devis modèles : Devis inaccessible", CType(5, SAPbouiCOM.BoMessageTime), True)

                        End If

                        'Récupérer le code de l'agence
                        If oRecordSet.Fields.Item("agence").Value.ToString <> "" Then

                            AgenceCode = oRecordSet.Fields.Item("agence").Value.ToString

                        Else

                            ' AgenceCode is Nothing when the quotation row is missing or its
                            ' ship-to code is empty. It is "" only on the non-wizard branch.
                            ' ModifFEetGarantie receives whichever value was set.
                            AgenceCode = Nothing

                        End If


                    Else

                        AgenceCode = Nothing

                    End If

                Else

                    AgenceCode = ""

                End If

                'Tester la colonne si le renouvellement est à l'initiale ou en cours
                If oForm.TypeEx = "IXVINOR_FAssREND" Then

                    'Faire la mise à jour de la nouvelle FE dans le contrat d'engagement ainsi que le nouveau lieu dans la FE correspondante
                    For i As Integer = 0 To oGridFE.Rows.Count - 1

                        ' Every row of gSelFE is processed, whether or not it is selected. The
                        ' Ancien équipement column gives the replaced card and column 0 the new
                        ' card, and both go to ModifFEetGarantie.
                        Dim listeFE1 As Integer
                        Dim insID As Integer


                        listeFE1 = oGridFE.DataTable.GetValue("Ancien équipement", i)
                        insID = oGridFE.DataTable.GetValue(0, i)

                        'Garantie clause
                        'Mettre à jour dans le contrat d'engagement la nouvelle FE
                        If ModifFEetGarantie(pFormUID, insID, AgenceCode, oAR, listeFE1) = False Then

                            ' The first card that fails stops the loop and rolls back every card
                            ' and warranty update made before it.
                            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_ValidationFE : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", CType(5, SAPbouiCOM.BoMessageTime), True)
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            SBOTools.AddLog("frmAssistantRenouvellement_ValidationFE : RollBack effectué", SBOTools.enumAlertLevel.Information)

                            'Waiter Stop
                            oWait.Close()

                            Exit Sub

                        Else

                            SBOTools.AddLog("Renouvellement_ValidationFE : Mise à jour de la FE et du contrat de garantie effectuée", SBOTools.enumAlertLevel.Trace)

                        End If

                    Next

                Else

                    'Préparer la commande pour mettre à jour les FE avec les informations saisies
                    sSQL = "SELECT insID, internalSN FROM OINS WHERE InsID in("

                    'Récupérer les FE cochés
                    For i As Integer = 0 To oGrid.Rows.SelectedRows.Count - 1

                        'Récupérer les FE cochés par l'utilisateur
                        sSQL = sSQL & oGrid.DataTable.GetValue(0, oGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString & ","

                    Next

                    ' The list built above ends with a comma, which Substring drops before the
                    ' closing parenthesis. For example, selected ids 12 and 15 become in(12,15).
                    oRecordSet.DoQuery(sSQL.Substring(0, sSQL.Length - 1) & ")")

                    ' Each card found is updated with -1 as the old card, because the non-deal
                    ' renewals involve no replacement card.
                    While oRecordSet.EoF = False

                        'Mettre à jour FE
                        SBOTools.AddLog("Renouvellement_ValidationFE : Mise à jour de la FE et du contrat de garantie ", SBOTools.enumAlertLevel.Debug)

                        'Mettre à jour dans le contrat d'engagement la nouvelle FE
                        If ModifFEetGarantie(pFormUID, CInt(oRecordSet.Fields.Item("insID").Value), AgenceCode, oAR, -1) = False Then

                            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_ValidationFE : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", CType(5, SAPbouiCOM.BoMessageTime), True)
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")

                            SBOTools.AddLog("frmAssistantRenouvellement_ValidationFE : RollBack effectué", SBOTools.enumAlertLevel.Information)

                            'Waiter Stop
                            oWait.Close()

                            Exit Sub

                        End If

                        SBOTools.AddLog("Renouvellement_ValidationFE : Mise à jour de la FE et du contrat de garantie effectuée", SBOTools.enumAlertLevel.Trace)

                        oRecordSet.MoveNext()

                    End While

                End If

                SBOTools.AddLog("Renouvellement_ValidationFE : Création du contrat de location", SBOTools.enumAlertLevel.Debug)

                ' A new contract object is filled from the wizard's data sources and edit texts.
                ' tDateFIN sets both the contract end date and the two end-date user fields.
                CS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

                'Récupération des modéles de contrat
                CS.ContractTemplate = SBOTools.GetValDataSource(pFormUID, "ModeleCon", True)
                CS.ServiceType = SAPbobsCOM.BoServiceTypes.st_Regular

                ' The renewal record keeps the source contract number and the previous renewal
                ' tracking value, alongside the elements it collects later.
                oAR.BaseContractID = SBOTools.GetValDataSource(pFormUID, "NumContrat", True)
                oAR.AncienSuiviRen = frmAssistantRenouvellement_AncienSuiviRen


                CS.Remarks = "Renouvellement du contrat n°" & SBOTools.GetValDataSource(pFormUID, "NumContrat", True) & vbCr & SBOTools.GetValDataSource(pFormUID, "Remarques", True)
                CS.Status = SAPbobsCOM.BoSvcContractStatus.scs_Approved
                CS.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber
                CS.StartDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateDeb"))
                CS.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                CS.UserFields.Fields.Item("U_IXVINOR_FININIT").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                CS.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                CS.CustomerCode = SBOTools.GetValDataSource(pFormUID, "Client", True)
                CS.UserFields.Fields.Item("U_IXVINOR_TermEchu").Value = SBOTools.GetValDataSource(pFormUID, "TermEchu", True)
                SaveRIBData(CS, SBOTools.GetValDataSource(pFormUID, "RIB", True), SBOTools.GetValDataSource(pFormUID, "RUM", True))
                CS.UserFields.Fields.Item("U_TypeLoc").Value = SBOTools.GetValDataSource(pFormUID, "TypeLoc", True)

                'Mettre à jour le code d'autorisation pour les propriétaire
                If CType(oItems.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected IsNot Nothing AndAlso CType(oItems.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected.Value <> 0 Then

                    ' Owner is set only when the combo has a selection whose value is not 0.
                    ' Otherwise it is left untouched.
                    CS.Owner = CType(oItems.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected.Value

                End If

                If oForm.TypeEx = "IXVINOR_FAssRENE" Then

                    SBOTools.AddLog("Renouvellement_ValidationFE : Ajout des FE au contrat d'entretien", SBOTools.enumAlertLevel.Debug)

                Else

                    SBOTools.AddLog("Renouvellement_ValidationFE : Ajout des FE au contrat de location", SBOTools.enumAlertLevel.Debug)

                End If

                'Insertion des lignes
                sSQL = "SELECT InternalSN, ItemCode, ItemName, ItemGroup, manufSN,InsID FROM OINS WHERE InsID in("

                'Récupérer les FE cochés
                For intI As Integer = 0 To oGrid.Rows.SelectedRows.Count - 1

                    sSQL = sSQL & oGrid.DataTable.GetValue(0, oGrid.Rows.SelectedRows.Item(intI, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString() & ","

                Next

                ' The same selected cards are queried again, this time for the fields each
                ' contract line needs and for the ids kept in listeFE.
                oRecordSet.DoQuery(sSQL.Substring(0, sSQL.Length - 1) & ")")

                ' listeFE is sized from the record count before the loop fills it with one id per
                ' record.
                ReDim listeFE(oRecordSet.RecordCount)

                Dim intFE As Integer
                intFE = 0

                CS.Lines.SetCurrentLine(0)

                While oRecordSet.EoF = False

                    listeFE(intFE) = oRecordSet.Fields.Item("InsID").Value

                    intFE = intFE + 1

                    CS.Lines.InternalSerialNum = oRecordSet.Fields.Item("InternalSN").Value
                    CS.Lines.ItemCode = oRecordSet.Fields.Item("ItemCode").Value
                    CS.Lines.ItemName = oRecordSet.Fields.Item("ItemName").Value
                    CS.Lines.ItemGroup = oRecordSet.Fields.Item("ItemGroup").Value
                    CS.Lines.ManufacturerSerialNum = oRecordSet.Fields.Item("manufSN").Value

                    oRecordSet.MoveNext()

                    If oRecordSet.EoF = False Then

                        CS.Lines.Add()

                    End If

                End While

                'Mettre à jour le contrat
                SBOTools.AddLog("Renouvellement_ValidationFE : Enregistrement du nouveau contrat", SBOTools.enumAlertLevel.Debug)
                ' The new key is read right after Add and registered in the renewal record as a
                ' service contract element. The return code is checked just after that.
                lRetCode = CS.Add()
                SBOTools.AddLog("Renouvellement_ValidationFE : Récupération du numéro du nouveau contrat", SBOTools.enumAlertLevel.Trace)
                newCS = SBOcomp.GetNewObjectKey

                oAR.AddElements(newCS, clsAnnulation.enTypeElement.ContratDeService)

                'Si la création rencontre des problèmes
                If lRetCode <> 0 Then

                    SBOcomp.GetLastError(lErrCode, sErrMsg)
                    SBOTools.SetStatusBarMessage("LocaOne : Impossible de créer le contrat de service ! Err#" & lErrCode.ToString & ":" & sErrMsg, CType(5, SAPbouiCOM.BoMessageTime), True)

                    'Le texte de cette ligne ne doit pas etre modifier (recherche pour annulation renouvellement)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")

                    'Waiter Stop
                    oWait.Close()
                    Exit Sub

                Else

                    SBOTools.AddLog("Renouvellement_ValidationFE : Enregistrement du nouveau contrat réussie", SBOTools.enumAlertLevel.Trace)

                End If

                'Mettre à jour le contrat de service renouvellé
                SBOTools.AddLog("Renouvellement_ValidationFE : Mise à jour du contrat renouvellé", SBOTools.enumAlertLevel.Debug)
                ' Marks the source contract with the new contract number and sets its renewal
                ' tracking field to '-'. Text values pass through StrClean before they are
                ' concatenated.
                sSQL = "UPDATE OCTR SET U_IXVINOR_CTRREN=" & newCS.ToString & ", U_IXVINOR_SUIVIREN='-' WHERE ContractID='" & StrClean(SBOTools.GetValDataSource(pFormUID, "NumContrat", True).ToString) & "'"

                SBOTools.AddLog("Renouvellement_ValidationFE : " & sSQL, SBOTools.enumAlertLevel.SQL)

                oRecordSet.DoQuery(sSQL)

                ''Enregistrement des infos de l'annulation du renouvellement
                ''Ajout d'un objet AnnulRenouvellement dans oAR
                oAR.ColNewCS.Add(newCS)

                'Clôturer l'ancien contrat d'engagemnt

                If oForm.TypeEx = "IXVINOR_FAssREND" Then

                    ' For the deal renewal only, the old commitment contract is closed. A failure
                    ' rolls back the new contract and every card update.
                    If frmAssistantRenouvellement_CloseOldContrat_ISS_DEAL(pFormUID, newCS, oAR) = False Then

                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        SBOTools.AddLog("frmAssistantRenouvellement_ValidationFE : RollBack effectué", SBOTools.enumAlertLevel.Information)

                        'Waiter Stop
                        oWait.Close()
                        Exit Sub

                    Else

                        SBOTools.AddLog("Renouvellement_ValidationFE : Rupture de l'ancien contrat effectuée", SBOTools.enumAlertLevel.Trace)

                    End If

                End If


                'Création des événements pour chaque équipement LocaOne et FE dans la table MG2S_LOCAONE_EVTFE
                For intI As Integer = 0 To oGrid.Rows.SelectedRows.Count - 1

                    'Récupérer les FE cochés par l'utilisateur
                    sSQL = sSQL & oGrid.DataTable.GetValue(0, oGrid.Rows.SelectedRows.Item(intI, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString & ","

                    SBOTools.AddLog("Renouvellement_ValidationFE : Création d'un enregistrement dans IXVINOR_LOCAONE_EVTFE pour " & oGrid.DataTable.GetValue(0, oGrid.Rows.SelectedRows.Item(intI, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString, SBOTools.enumAlertLevel.Debug)

                    sSQL = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) "
                    ' Code and name both get max(code)+1, computed by the same INSERT ... SELECT
                    ' over the table. An empty table yields '0', and a highest code of 41 yields
                    ' 42.
                    sSQL = sSQL & "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & oGrid.DataTable.GetValue(0, oGrid.Rows.SelectedRows.Item(intI, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString & " ,"
                    sSQL = sSQL & "'" & StrClean(frmAssistantRenouvellement_CardCode) & "', "
                    sSQL = sSQL & "'" & Format(Date.Now, "yyyyMMdd") & "',"
                    ' Time is stored as hours and minutes text, so 14:05 is written as '1405'.
                    sSQL = sSQL & "'" & Format(Date.Now, "HHmm") & "',"
                    sSQL = sSQL & "11,"
                    sSQL = sSQL & "'',"
                    sSQL = sSQL & "'',"
                    sSQL = sSQL & "'',"
                    sSQL = sSQL & "'',"
                    sSQL = sSQL & "'',"
                    sSQL = sSQL & "'" & StrClean(SBOcomp.UserName) & "',"
                    sSQL = sSQL & "'" & StrClean(My.Computer.Name) & "',"
                    sSQL = sSQL & newCS.ToString
                    sSQL = sSQL & " FROM [@IXVINOR_LOCAONE_EVTFE]"

                    SBOTools.AddLog("Renouvellement_ValidationFE : " & sSQL, SBOTools.enumAlertLevel.SQL)

                    oRecordSet.DoQuery(sSQL)

                    oAR.AddLastEvtFE()

                Next

                SBOTools.AddLog("Renouvellement_ValidationFE : Création d'un événement dans IXVINOR_LOCAONE_EVTCS", SBOTools.enumAlertLevel.Debug)

                'Création des événements pour le contrat de service dans la table MG2S_LOCAONE_EVTCS
                sSQL = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) "
                ' Writes a single contract event for the new contract, using the same numbering as
                ' the card events. One of the label fields holds the source contract number.
                sSQL = sSQL & "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & newCS.ToString & ", "
                sSQL = sSQL & "'" & StrClean(frmAssistantRenouvellement_CardCode) & "', "
                sSQL = sSQL & "'" & Format(Date.Now, "yyyyMMdd") & "',"
                sSQL = sSQL & "'" & Format(Date.Now, "HHmm") & "',"
                sSQL = sSQL & "11,"
                sSQL = sSQL & "'',"
                sSQL = sSQL & "'" & StrClean(SBOTools.GetValDataSource(pFormUID, "NumContrat", True)) & "',"
                sSQL = sSQL & "'',"
                sSQL = sSQL & "'',"
                sSQL = sSQL & "'',"
                sSQL = sSQL & "'" & StrClean(SBOcomp.UserName) & "',"
                sSQL = sSQL & "'" & StrClean(My.Computer.Name) & "'"
                sSQL = sSQL & " FROM [@IXVINOR_LOCAONE_EVTCS]"

                SBOTools.AddLog("Renouvellement_ValidationFE : " & sSQL, SBOTools.enumAlertLevel.SQL)

                oRecordSet.DoQuery(sSQL)

                oAR.AddLastEvtCS()

                'Intégration d'une simulation de renouvellement

                ' Saved after the events, which the record must hold to cancel them.
                'Sauvegarder et récupérer la clé primaire de l'objet renouvellement
                frmAssistantRenouvellement_NumOp = oAR.Save()

                'Mettre à jour l'activité de renouvellement
                UpdateActivity(pFormUID, frmAssistantRenouvellement_NumOp)

                SBOTools.AddLog("Renouvellement_ValidationFE : Création du contrat effectuée", SBOTools.enumAlertLevel.Trace)

                SBOTools.AddLog("Renouvellement_ValidationFE : Modification de la date du contrat", SBOTools.enumAlertLevel.Debug)

                ' The added contract is reloaded by its new key. Its description and dates are
                ' then changed on the stored record and saved with Update.
                CS.GetByKey(newCS)

                'Modifier la date du contrat
                Dim nPeriodeTotale As Integer
                Dim nDureeInitiale As Integer
                Dim nDureeDeVentile As Integer
                Dim nDureeVentiles As Integer

                If oForm.TypeEx = "IXVINOR_FAssREND" Then

                    'Modifier l'info de la description
                    'Vérifier la durée fermes pour le Deal
                    nPeriodeTotale = SBOTools.GetSelect("Select isnull(U_DureeTotale, 0) FROM [@IXVINOR_DEALFE] where Code = '" & StrClean(oForm.DataSources.UserDataSources.Item("TypeEng").ValueEx) & "'")
                    ' Both durations are read from the deal type row whose Code equals the TypeEng
                    ' value. Null values are read as 0.
                    nDureeInitiale = SBOTools.GetSelect("Select isnull(U_DureeInitiale, 0) FROM [@IXVINOR_DEALFE] where Code = '" & StrClean(oForm.DataSources.UserDataSources.Item("TypeEng").ValueEx) & "'")
                    nDureeDeVentile = oForm.DataSources.UserDataSources.Item("Duree").Value
                    nDureeVentiles = nDureeDeVentile

                    ' When the months already billed plus the new duration exceed the deal's
                    ' total, only the remainder is firm. For example, billed 30, duration 36 and
                    ' total 60 give 66 > 60, so 60 - 30 = 30 firm months, and the description
                    ' reads 36 months including 30 firm.
                    If xVal(oForm.DataSources.UserDataSources.Item("DureeFact").Value) + nDureeDeVentile > nPeriodeTotale Then

                        nDureeVentiles = nPeriodeTotale - xVal(oForm.DataSources.UserDataSources.Item("DureeFact").Value)
                        CS.Description = "Location full service " & nDureeDeVentile.ToString & " mois dont " & nDureeVentiles.ToString & " mois fermes (Renouvellement)"

                    Else

                        CS.Description = "Location full service " & nDureeDeVentile.ToString & " mois fermes (Renouvellement)"

                    End If

                End If

                ' The header end date is set again from tDateFIN before each line is compared with
                ' it.
                CS.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))

                'Modifier les dates de lignes
                For intI As Integer = 0 To CS.Lines.Count - 1

                    'Positionner dans la ligne
                    CS.Lines.SetCurrentLine(intI)

                    'Modifier la date de fin du contrat
                    If CS.Lines.EndDate > CS.EndDate Then

                        ' A line that ends after the contract is cut back to the contract end.
                        ' Lines that end earlier keep their own date.
                        CS.Lines.EndDate = CS.EndDate

                    End If

                Next

                'Si la modification foire
                lRetCode = CS.Update()
                ' This failure still rolls back, because the contract, the events and the renewal
                ' record written above all belong to the open transaction.
                If lRetCode <> 0 Then

                    SBOcomp.GetLastError(lErrCode, sErrMsg)
                    SBOTools.SetStatusBarMessage("LocaOne : Impossible de modifier la date de fin du contrat de service ! annulation du renouvellement. Err#" & lErrCode.ToString & ":" & sErrMsg, CType(5, SAPbouiCOM.BoMessageTime), True)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")

                    'Waiter Stop
                    oWait.Close()
                    Exit Sub

                Else

                    SBOTools.AddLog("Renouvellement_ValidationFE : Modification de la date du contrat effectuée", SBOTools.enumAlertLevel.Trace)

                End If

                'Alerte
                'Insertion de la dernière CS renouvellée dans la MG2S_ContratService

                SBOTools.AddLog("Renouvellement_ValidationFE : Ajout d'une extention du contrat dans IXVINOR_ContratService", SBOTools.enumAlertLevel.Debug)

                Dim oTableAlerte As SAPbobsCOM.UserTable
                ' Adds one row to the contract alert table, keyed by the new contract number in
                ' both Code and Name. It holds the alert, the frequency, the generation day, the
                ' document type, the quotation number and the series.
                oTableAlerte = SBOcomp.UserTables.Item("IXVINOR_ContratService")
                'Ajout dans la table
                oTableAlerte.Code = newCS
                oTableAlerte.Name = newCS
                oTableAlerte.UserFields.Fields.Item("U_AlerteTxt").Value = SBOTools.GetValEditText(pFormUID, "tAlerteTex")
                oTableAlerte.UserFields.Fields.Item("U_AlerteDate").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tAlerteDat"))
                oTableAlerte.UserFields.Fields.Item("U_FrequQte").Value = SBOTools.GetValEditText(pFormUID, "tFrequQte")
                oTableAlerte.UserFields.Fields.Item("U_FrequUnite").Value = SBOTools.GetValComboBox(pFormUID, "cFrequUnit")
                oTableAlerte.UserFields.Fields.Item("U_JourGen").Value = SBOTools.GetValEditText(pFormUID, "tJourGen")
                oTableAlerte.UserFields.Fields.Item("U_TypeDoc").Value = SBOTools.GetValComboBox(pFormUID, "cTypeDoc")

                'Ajout du N° de devis
                oTableAlerte.UserFields.Fields.Item("U_NumDevis").Value = frmAssistantRenouvellement_DevisModele_DocNum.ToString

                'Mettre à jour la souche (contrat annuel, longue durée) 
                oTableAlerte.UserFields.Fields.Item("U_Souche").Value = SBOTools.GetValComboBox(pFormUID, "cSouche")

                'Insertion dans la table
                lRetCode = oTableAlerte.Add

                'Si jamais il y'a un problème
                If lRetCode <> 0 Then

                    ' Failing to add the alert row undoes the whole renewal, since the commit
                    ' comes only after this step.
                    SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_ValidationFE : " & SBOcomp.GetLastErrorDescription(), CType(5, SAPbouiCOM.BoMessageTime), True)

                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")

                    SBOTools.AddLog("frmAssistantRenouvellement_ValidationFE : RollBack effectué", SBOTools.enumAlertLevel.Information)

                    'Waiter Stop
                    oWait.Close()

                    Exit Sub

                End If

                SBOTools.AddLog("Renouvellement_ValidationFE : Ajout d'une extention du contrat dans IXVINOR_ContratService effectuée", SBOTools.enumAlertLevel.Trace)

                ' This is the commit point. Everything after it runs outside the transaction, so a
                ' failure in the quotation link, the document prompts or the key correction no
                ' longer undoes the renewal.
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

                'Mettre à jour le contrat du devis modèle
                UpdateDevisModeleContractID(newCS)

                'Waiter stop
                oWait.Close()

                'Propose les documents
                SBOTools.AddLog("Renouvellement_ValidationFE : Proposition d'impression de document", SBOTools.enumAlertLevel.Trace)

                'Réinitialiser le paramétrage
                frmSelectionModeleContrat.ResetParam()

                ' The contract is loaded again so that its customer code and ContractID can feed
                ' the document selection form.
                CS.GetByKey(newCS)
                frmSelectionModeleContrat.Operation = oAR.NumOperation

                Select Case oForm.TypeEx

                    ' Only these two form types offer documents. The maintenance type goes
                    ' straight to the key correction.
                    Case "IXVINOR_FAssREN", "IXVINOR_FAssREND"

                        If SBOapp.MessageBox("Voulez-vous générer le(s) document(s) ""Avenant de renouvellement""?", 1, "Oui", "Non", "") = 1 Then

                            'Imprimer le document
                            frmSelectionModeleContrat.insID = listeFE
                            frmSelectionModeleContrat.CardCode = CS.CustomerCode
                            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                            frmSelectionModeleContrat.PrefixDoc = "Av_Renouv"
                            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                            frmSelectionModeleContrat.ContractID = CS.ContractID

                            ' After the amendment is accepted, this second question decides the
                            ' Boolean passed to frmSelectionModeleContrat_Load: True when the
                            ' authorisation is wanted as well.
                            If SBOapp.MessageBox("Voulez-vous générer le document ""Autorisation de prélèvement""?", 1, "Oui", "Non", "") = 1 Then

                                SBOTools.AddLog("MiseEnService_ValidationFE :  Impression de document (Avenant de renouvellement & Autorisation de prélèvement)", SBOTools.enumAlertLevel.Debug)

                                'Appel de l'assistant de selection et de replacement
                                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(True)

                            Else

                                SBOTools.AddLog("MiseEnService_ValidationFE :  Impression de document (Avenant de renouvellement)", SBOTools.enumAlertLevel.Debug)

                                'Appel de l'assistant de selection et de replacement
                                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)

                            End If

                        Else

                            'Imprimer le document
                            If SBOapp.MessageBox("Voulez-vous générer le document ""Autorisation de prélèvement""?", 1, "Oui", "Non", "") = 1 Then

                                SBOTools.AddLog("MiseEnService_ValidationFE : Impression de document (Autorisation de prélèvement)", SBOTools.enumAlertLevel.Debug)

                                ' When the amendment is declined, the authorisation can still be
                                ' produced on its own, and no card ids are passed.
                                frmSelectionModeleContrat.insID = Nothing
                                frmSelectionModeleContrat.CardCode = CS.CustomerCode
                                frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.AutorisationDePrelevement
                                frmSelectionModeleContrat.ContractID = CS.ContractID
                                frmSelectionModeleContrat.PrefixDoc = "AutorisPrelev"
                                frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'autorisation de prélèvement"

                                'Appel de l'assistant de selection et de replacement
                                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)

                            End If

                        End If


                End Select

                'Correction des données
                If SBOTools.CorrectServiceContractNextKey() = False Then

                    ' A failed correction is only reported, because the renewal is already
                    ' committed.
                    SBOTools.SetStatusBarMessage("LocaOne : " & SBOTools.LastErrorString, CType(5, SAPbouiCOM.BoMessageTime), True)

                    SBOapp.MessageBox("Le renouvellement a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.", 1, "Ok", "", "")

                Else

                    SBOTools.SetStatusBarMessage("LocaOne : Renouvellement effectuée.", CType(5, SAPbouiCOM.BoMessageTime), False)

                    SBOapp.MessageBox("Renouvellement effectuée.", 1, "Ok", "", "")

                End If

                'Finir par fermer la fenêtres
                SBOTools.AddLog("Renouvellement_ValidationFE : Fermeture de la fenêtre de l'assistant", SBOTools.enumAlertLevel.Trace)
                ' The wizard closes only on full success. Every early exit leaves it open so the
                ' input can be corrected.
                oForm.Close()


            Catch ex As Exception

                'Étape pour corriger le problème d'ouverture de transaction
                If SBOTools.InTransaction = True Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")

                ' The catch also receives exceptions raised after the commit. In that case
                ' InTransaction is False and nothing is rolled back, but this log line is still
                ' written.
                SBOTools.AddLog("frmAssistantRenouvellement_ValidationFE : RollBack effectué", SBOTools.enumAlertLevel.Information)

                SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_ValidationFE : " & ex.Message & vbNewLine & ex.StackTrace, CType(20, SAPbouiCOM.BoMessageTime), True)

                'Waiter Stop
                oWait.Close()

            End Try


        ElseIf sCheckSaisie.Contains("(Err)") Then
            ' A check result containing the (Err) marker means a value is present but incorrect.
            ' DataERR strips the marker, so 'X(Err)' is shown as 'X'.
            GoTo DataERR

        Else

            ' Any other non-empty result is treated as the name of a missing field and is shown as
            ' it stands.
            GoTo DataEnd

        End If

        ' Stops the validation path from falling through into the message labels below.
        Exit Sub

DataERR:
        'Alerter le client et l'inviter à compléter le champ obligatoire manquant
        SBOTools.AddLog("Renouvellement_ValidationFE : Erreur : les champs ne sont pas correctement renseigné", SBOTools.enumAlertLevel.Debug)
        SBOapp.MessageBox("Veuillez renseigner une information correcte dans le champ " & sCheckSaisie.Replace("(Err)", ""), 1, "Ok", "", "")

        Exit Sub

DataEnd:

        'Alerter le client et l'inviter à compléter le champ obligatoire manquant
        SBOTools.AddLog("Renouvellement_ValidationFE : Erreur : la saisie est incomplète", SBOTools.enumAlertLevel.Debug)
        SBOapp.MessageBox("Veuillez renseigner une information dans le champ " & sCheckSaisie, 1, "Ok", "", "")

        Exit Sub

    End Sub

End Module
