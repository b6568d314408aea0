' Undoes an equipment exchange on a rental service contract through the SAP Business One DI API,
' and keeps the IDs this needs across serialization. The serialization constructor and
' GetObjectData mirror each other key by key on top of the base clsAnnulation data, so a stored
' exchange can be reloaded and later reversed by DoAnnulation. DoAnnulation reads the warranty
' contracts of both equipment cards before opening a transaction. It then unlinks contracts and
' cards, restores saved card and contract data from the base dictionaries InfosFEs and InfosCSs,
' rebuilds the rental contract lines, and relinks or rebuilds the warranty contracts. Each checked
' failure inside the transaction rolls it back before leaving, and attachment, link-backup and
' next-key cleanup runs only after the commit.
Imports System.Runtime.Serialization
Imports SAPbobsCOM
Imports LorriNo

''' <summary>
''' With ISerializable, the formatter calls GetObjectData to save and the (info, context)
''' constructor to restore, so both must use the same keys and Int32 types.
''' </summary>
<Serializable()> _
Friend Class clsAnnulEchangeLD
    Inherits clsAnnulation
    Implements ISerializable

    ''' <summary>
    ''' Rental service contract whose lines the exchange changed; DoAnnulation reads it as iFEp and
    ''' rebuilds its lines.
    ''' </summary>
    Public ContractID_Location As Integer
    ''' <summary>
    ''' Equipment card taken out by the exchange (iFEr2 in DoAnnulation); the undo puts it back into
    ''' the rental contract.
    ''' </summary>
    Public InsID_Remplacee As Integer
    ''' <summary>
    ''' Equipment card brought in by the exchange (iFEr in DoAnnulation); it is excluded when the
    ''' rental contract lines are collected and rebuilt.
    ''' </summary>
    Public InsID_Remplacante As Integer

    ''' <summary>
    ''' Old and new warranty contract IDs for each card. DoAnnulation treats -1 in an Ancien field
    ''' as no warranty contract to restore. For the replaced card it deletes the Nouveau contract
    ''' only when it differs from the Ancien one.
    ''' </summary>
    Public AncienContratGarantieFEremplacee As Integer
    Public NouveauContratGarantieFEremplacee As Integer
    Public AncienContratGarantieFEremplacante As Integer
    Public NouveauContratGarantieFEremplacante As Integer
    ''' <summary>
    ''' Fixes the operation type so base-class code can tell this cancellation is an exchange.
    ''' </summary>
    Public Sub New()
        TypeOperation = enTypeOperation.Echange
    End Sub
    ''' <summary>
    ''' Writes the base data first, then the seven Int32 fields under their own names. Any failure
    ''' is replaced by a generic exception without the original as inner exception.
    ''' </summary>
    Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Try
            MyBase.GetObjectData(info, context)
            info.AddValue("ContractID_Location", ContractID_Location)

            info.AddValue("InsID_Remplacee", InsID_Remplacee)
            info.AddValue("InsID_Remplacante", InsID_Remplacante)

            info.AddValue("AncienContratGarantieFEremplacee", AncienContratGarantieFEremplacee)
            info.AddValue("NouveauContratGarantieFEremplacee", NouveauContratGarantieFEremplacee)
            info.AddValue("AncienContratGarantieFEremplacante", AncienContratGarantieFEremplacante)
            info.AddValue("NouveauContratGarantieFEremplacante", NouveauContratGarantieFEremplacante)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    ''' <summary>
    ''' The base constructor runs outside the Try, so its errors pass through unchanged. A missing
    ''' key or a non-Int32 value in GetInt32 ends up as the generic deserialization exception.
    ''' </summary>
    Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        Try
            ContractID_Location = info.GetInt32("ContractID_Location")

            InsID_Remplacee = info.GetInt32("InsID_Remplacee")
            InsID_Remplacante = info.GetInt32("InsID_Remplacante")

            AncienContratGarantieFEremplacee = info.GetInt32("AncienContratGarantieFEremplacee")
            NouveauContratGarantieFEremplacee = info.GetInt32("NouveauContratGarantieFEremplacee")
            AncienContratGarantieFEremplacante = info.GetInt32("AncienContratGarantieFEremplacante")
            NouveauContratGarantieFEremplacante = info.GetInt32("NouveauContratGarantieFEremplacante")

        Catch ex As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub

    ''' <summary>
    ''' Restores the state before the exchange as one DI API transaction. Every step after
    ''' StartTransaction ends with EndTransaction, either wf_RollBack on a failure or wf_Commit at
    ''' the end.
    ''' </summary>
    Public Overrides Sub DoAnnulation()
        Dim strNomFonction As String = "Annulation Echange"
        ' colfsc_L holds the other card IDs of the rental contract. colfsc_G and
        ' colfsc_G_FEremplacante hold the other card IDs of the warranty contracts of the replaced
        ' and replacing cards, and are set to Nothing when there are none.
        Dim colfsc_L As Collection
        Dim colfsc_G As Collection
        Dim colfsc_G_FEremplacante As Collection

        Dim intNbFEavantEchange As Integer
        Dim lngErrCode As Integer
        Dim iFEr As Integer
        Dim iFEr2 As Integer
        Dim iFEp As Integer

        Dim strLastFEr As String = ""
        Dim strLastFEp As String = ""
        Dim intContractGarantieFEr As Integer
        Dim intContractGarantieFEp As Integer

        Dim oCSLoc As ServiceContracts
        Dim oEQ As CustomerEquipmentCards
        Dim oEQr As CustomerEquipmentCards

        Dim oCSGar As ServiceContracts
        Dim oCSGarfrmp As ServiceContracts
        Dim rec As SAPbobsCOM.Recordset

        intNbFEavantEchange = 0
        colfsc_L = New Collection
        colfsc_G = New Collection
        colfsc_G_FEremplacante = New Collection

        SBOTools.AddLog(strNomFonction & " : Début", clsSBOTools.csCategories.csModule)
        ' Each business object is created once; oCSGar and oCSGarfrmp are reloaded with GetByKey
        ' for several different contracts below.
        rec = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        oEQ = SBOcomp.GetBusinessObject(BoObjectTypes.oCustomerEquipmentCards)
        oEQr = SBOcomp.GetBusinessObject(BoObjectTypes.oCustomerEquipmentCards)
        oCSLoc = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)
        oCSGarfrmp = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)
        oCSGar = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)

        ' Note the crossed names: iFEr is the replacing card, iFEr2 the replaced card, iFEp the
        ' rental contract.
        iFEr = InsID_Remplacante
        iFEr2 = InsID_Remplacee
        iFEp = ContractID_Location

        'Verifier si un appel de service existe
        If checkServicesCallsOnFE(iFEr.ToString) Then
            Throw New ExceptionAnnulation(strNomFonction & " : Annulation impossible, un appel de service existe sur la FE " & iFEr.ToString, False)
        End If
        ' Both cards are checked before any query or transaction, so a refused undo leaves nothing
        ' to roll back.
        If checkServicesCallsOnFE(iFEr2.ToString) Then
            Throw New ExceptionAnnulation(strNomFonction & " : Annulation impossible, un appel de service existe sur la FE " & iFEr2.ToString, True)
        End If
        'collecter les contrats de garantie
        rec.DoQuery("SELECT CTR1.ContractID FROM CTR1 LEFT JOIN OCTR ON OCTR.ContractID=CTR1.ContractID " & _
                "WHERE SrvcType='W' AND insID=" & iFEr.ToString)
        ' Only the first row's ContractID is kept. The second query lists the contract's other
        ' cards; for a warranty contract covering cards 5, 8 and 9 with iFEr = 5,
        ' colfsc_G_FEremplacante becomes {"8","9"}.
        If Not rec.EoF Then
            intContractGarantieFEr = rec.Fields.Item("ContractID").Value
            rec.DoQuery("SELECT Insid FROM CTR1 where ContractID=" & intContractGarantieFEr.ToString & " and Insid<>" & iFEr.ToString)
            If Not rec.EoF Then
                While Not rec.EoF
                    colfsc_G_FEremplacante.Add(rec.Fields.Item("insID").Value.ToString)
                    rec.MoveNext()
                End While
            Else
                colfsc_G_FEremplacante = Nothing
            End If
        Else
            ' -1 marks that no warranty contract was found; the unlink and relink steps below skip
            ' this value.
            intContractGarantieFEr = -1
            colfsc_G_FEremplacante = Nothing
        End If
        rec.DoQuery("SELECT CTR1.ContractID FROM CTR1 LEFT JOIN OCTR ON OCTR.ContractID=CTR1.ContractID " & _
                "WHERE SrvcType='W' AND insID=" & iFEr2.ToString)
        ' Same lookup for the replaced card, filling colfsc_G with the other cards of its warranty
        ' contract.
        If Not rec.EoF Then
            intContractGarantieFEp = rec.Fields.Item("ContractID").Value
            rec.DoQuery("SELECT Insid FROM CTR1 where CTR1.ContractID=" & intContractGarantieFEp.ToString & " and InsId<>" & iFEr2.ToString)
            If Not rec.EoF Then
                While Not rec.EoF
                    colfsc_G.Add(rec.Fields.Item("insID").Value.ToString)
                    rec.MoveNext()
                End While
            Else
                colfsc_G = Nothing
            End If
        Else
            intContractGarantieFEp = -1
            colfsc_G = Nothing
        End If

        ' The transaction opens only after the read-only checks and lookups, so their failures
        ' need no rollback.
        LorriNo.SBOTools.StartTransaction()


        SBOTools.AddLog(strNomFonction & " : Sauvegarde des autres FE du contrat de loc.", clsSBOTools.csCategories.csFunction)
        ' Taken before unlinking and updating, so the list reflects the rental contract's current
        ' lines minus the replacing card.
        rec.DoQuery("SELECT ItemCode, InsID FROM CTR1 WHERE ContractID=" & iFEp.ToString & " AND InsID<>" & iFEr.ToString)
        While Not rec.EoF
            colfsc_L.Add(rec.Fields.Item("InsId").Value.ToString)
            rec.MoveNext()
        End While

        'Délinkage
        SBOTools.AddLog(strNomFonction & " : Délinkage", clsSBOTools.csCategories.csFunction)
        SBOTools.AddLog(strNomFonction & " : a. Délinkage du contrat de location " & iFEp.ToString, clsSBOTools.csCategories.csDetails)

        ' Unlinking comes first: rental contract, then each warranty contract found, then both
        ' cards. The card and contract updates below need these links removed.
        If Not SBOTools.UnLinkServiceContract(iFEp) Then
            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, clsSBOTools.csCategories.csModule, False, "Opération annulée")
            Throw New ExceptionAnnulation("LocaOne : " & strNomFonction & " : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", False)
        End If

        SBOTools.AddLog(strNomFonction & " : a. Délinkage de ContractIDgarantie_FE1", clsSBOTools.csCategories.csDetails)
        If intContractGarantieFEr <> -1 AndAlso Not SBOTools.UnLinkServiceContract(intContractGarantieFEr) Then
            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, clsSBOTools.csCategories.csModule, False, "Opération annulée")
            Throw New ExceptionAnnulation("LocaOne : " & strNomFonction & " : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", False)
        End If
        SBOTools.AddLog(strNomFonction & " : a. Délinkage de ContractIDgarantie_FE2", clsSBOTools.csCategories.csDetails)
        If intContractGarantieFEp <> -1 AndAlso Not SBOTools.UnLinkServiceContract(intContractGarantieFEp) Then
            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, clsSBOTools.csCategories.csModule, False, "Opération annulée")
            Throw New ExceptionAnnulation("LocaOne : " & strNomFonction & " : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", False)
        End If
        SBOTools.AddLog(strNomFonction & " : b. Délinkage de insID_FE1", clsSBOTools.csCategories.csDetails)
        If Not SBOTools.UnLinkCustomerEquipmentCard(iFEr) Then
            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, clsSBOTools.csCategories.csModule, False, "Opération annulée")
            Throw New ExceptionAnnulation("LocaOne : " & strNomFonction & " : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", False)
        End If
        SBOTools.AddLog(strNomFonction & " : b. Délinkage de insID_FE2", clsSBOTools.csCategories.csDetails)
        If Not SBOTools.UnLinkCustomerEquipmentCard(iFEr2) Then
            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, clsSBOTools.csCategories.csModule, False, "Opération annulée")
            Throw New ExceptionAnnulation("LocaOne : " & strNomFonction & " : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", False)
        End If
        SBOTools.AddLog(strNomFonction & " : Délinkage effectué", clsSBOTools.csCategories.csFunction)
        SBOTools.AddLog(strNomFonction & " : Mise a jour de la FE remplaçante (et qu'on va remplacer) (" & iFEr.ToString & ")", clsSBOTools.csCategories.csFunction)
        ' Reloads the replacing card and writes back the data saved in InfosFEs under its insID.
        oEQ.GetByKey(iFEr)
        RestoreInfoFE(oEQ, InfosFEs.Item(iFEr))
        lngErrCode = oEQ.Update
        If lngErrCode <> 0 Then
            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, clsSBOTools.csCategories.csModule, False, "Opération annulée")
            Throw New ExceptionAnnulation("LocaOne : " & strNomFonction & " : Echec : " & SBOcomp.GetLastErrorDescription, False)
        End If
        SBOTools.AddLog(strNomFonction & " : Mise à jour de la FE " & iFEr.ToString & " effectuée", clsSBOTools.csCategories.csDetails)

        ' The warranty contract is restored only when saved data exists under its ID; a -1 ID is
        ' restored only if InfosCSs holds a -1 key.
        If InfosCSs.ContainsKey(intContractGarantieFEr) Then
            SBOTools.AddLog(strNomFonction & " : Mise à jour du contrat de garantie " & intContractGarantieFEr.ToString, clsSBOTools.csCategories.csFunction)
            oCSGar.GetByKey(intContractGarantieFEr)

            RestoreInfoCS(oCSGar, InfosCSs.Item(intContractGarantieFEr))

            lngErrCode = oCSGar.Update
            If lngErrCode <> 0 Then
                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, clsSBOTools.csCategories.csModule, False, "Opération annulée")
                Throw New ExceptionAnnulation("LocaOne : " & strNomFonction & " : Echec : " & SBOcomp.GetLastErrorDescription, False)
            End If
            SBOTools.AddLog(strNomFonction & " : Mise à jour du contrat " & intContractGarantieFEr.ToString & " effectuée", clsSBOTools.csCategories.csDetails)

        End If
        SBOTools.AddLog(strNomFonction & " : Mise à jour de la FE remplacée (et qui est maintenant remplaçante) (" & iFEr2.ToString & ")", clsSBOTools.csCategories.csFunction)
        oEQr.GetByKey(iFEr2)
        RestoreInfoFE(oEQr, InfosFEs.Item(iFEr2))
        lngErrCode = oEQr.Update
        ' Unlike the other steps, this failure shows a status-bar message, rolls back and returns
        ' without throwing, so the caller gets a normal return.
        If lngErrCode <> 0 Then
            SBOTools.SetStatusBarMessage("LocaOne : " & strNomFonction & " : La mise à jour de la fiche équipement de remplacement a échouée : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, clsSBOTools.csCategories.csModule, False, "Opération annulée")
            Exit Sub
        Else
            SBOTools.AddLog(strNomFonction & " : Mise à jour de la FE " & iFEr2.ToString & " effectuée", clsSBOTools.csCategories.csDetails)
        End If
        If InfosCSs.ContainsKey(intContractGarantieFEp) Then
            SBOTools.AddLog(strNomFonction & " : Mise à jour du contrat de garantie " & intContractGarantieFEp.ToString, clsSBOTools.csCategories.csFunction)
            oCSGarfrmp.GetByKey(intContractGarantieFEp)

            RestoreInfoCS(oCSGarfrmp, InfosCSs.Item(intContractGarantieFEp))

            lngErrCode = oCSGarfrmp.Update
            If lngErrCode <> 0 Then
                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, clsSBOTools.csCategories.csModule, False, "Opération annulée")
                Throw New ExceptionAnnulation("LocaOne : " & strNomFonction & " : Echec : " & SBOcomp.GetLastErrorDescription, False)
            Else
                SBOTools.AddLog(strNomFonction & " : Mise à jour du contrat " & intContractGarantieFEp.ToString & " effectuée", clsSBOTools.csCategories.csDetails)
            End If
        End If

        SBOTools.AddLog(strNomFonction & " : Rétablissement du contrat de location", clsSBOTools.csCategories.csFunction)
        ' The rental contract is set to the serial-number type before its lines are written from
        ' the equipment card data.
        oCSLoc.GetByKey(iFEp)
        oCSLoc.ContractType = BoContractTypes.ct_SerialNumber
        ' A new line is added only when the current one already has an item code, so an empty
        ' current line is reused. Example: starting on an empty line with colfsc_L = {"21","22"},
        ' card 21 fills it, a line is added for 22, and after the loop another is added for the
        ' replaced card.
        For Each FELfsc As String In colfsc_L
            'vérifier si la FEl existe toujours (car si on est là après une mauvaise annulation, ce n'est pas le cas)
            If oCSLoc.Lines.ItemCode <> "" Then
                oCSLoc.Lines.Add()
            End If
            rec.DoQuery("select * from OINS where insId=" & FELfsc)
            If Not rec.EoF Then
                oCSLoc.Lines.ItemCode = rec.Fields.Item("itemCode").Value()
                oCSLoc.Lines.InternalSerialNum = rec.Fields.Item("InternalSN").Value
            End If

        Next
        If oCSLoc.Lines.ItemCode <> "" Then
            oCSLoc.Lines.Add()
        End If
        ' oEQr still holds the replaced card as loaded and updated above, so the rental contract
        ' gets that card's item code and internal serial number back.
        oCSLoc.Lines.ItemCode = oEQr.ItemCode
        oCSLoc.Lines.InternalSerialNum = oEQr.InternalSerialNum

        lngErrCode = oCSLoc.Update
        If lngErrCode <> 0 Then
            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, clsSBOTools.csCategories.csModule, False, "Opération annulée")
            Throw New ExceptionAnnulation("LocaOne : " & strNomFonction & " : Echec : " & SBOcomp.GetLastErrorDescription, False)
        Else
            SBOTools.AddLog(strNomFonction & " : Mise à jour de " & iFEp.ToString & " effectuée", clsSBOTools.csCategories.csDetails)
        End If


        SBOTools.AddLog(strNomFonction & " : Relinkage des CS", clsSBOTools.csCategories.csFunction)
        ' Relinking of the replaced card's warranty contract, skipped when no old contract was
        ' recorded (-1).
        If AncienContratGarantieFEremplacee <> -1 Then
            ' With saved data for this contract, the link removed earlier is restored by
            ' ReLinkServiceContract; otherwise the contract lines are rebuilt by hand.
            If InfosCSs.ContainsKey(intContractGarantieFEr) Then
                SBOTools.AddLog(strNomFonction & " : Relinkage auto du CS " & intContractGarantieFEr.ToString, clsSBOTools.csCategories.csDetails)
                If intContractGarantieFEr <> -1 AndAlso Not SBOTools.ReLinkServiceContract(intContractGarantieFEr) Then
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, clsSBOTools.csCategories.csModule, False, "Opération annulée")
                    Throw New ExceptionAnnulation("LocaOne : " & strNomFonction & " : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", False)
                End If
            Else
                ' When the exchange reused the old contract, the new and old IDs are equal and
                ' nothing is deleted.
                If NouveauContratGarantieFEremplacee <> AncienContratGarantieFEremplacee Then
                    SBOTools.AddLog(strNomFonction & " : Suppression du contrat de garantie créé pour la FE remplacée", clsSBOTools.csCategories.csFunction)

                    SupprimeCS(NouveauContratGarantieFEremplacee, "", "", True, DateTime.MinValue, DateTime.MinValue)
                End If

                SBOTools.AddLog(strNomFonction & " : Rétablissement de la FE remplacée dans l'ancien contrat de garantie", clsSBOTools.csCategories.csFunction)
                oCSGar.GetByKey(AncienContratGarantieFEremplacee)
                oCSGar.ContractType = BoContractTypes.ct_SerialNumber
                ' Copies the replaced card's internal serial, item code, name, group and
                ' manufacturer serial from OINS onto the current line of the old warranty
                ' contract.
                rec.DoQuery("select * from OINS where InsId=" & iFEr2.ToString)

                oCSGar.Lines.InternalSerialNum = rec.Fields.Item("InternalSN").Value
                oCSGar.Lines.ItemCode = rec.Fields.Item("ItemCode").Value
                oCSGar.Lines.ItemName = rec.Fields.Item("ItemName").Value
                oCSGar.Lines.ItemGroup = rec.Fields.Item("ItemGroup").Value
                oCSGar.Lines.ManufacturerSerialNum = rec.Fields.Item("manufSN").Value
                If oCSGar.Update <> 0 Then
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, clsSBOTools.csCategories.csModule, False, "Opération annulée")
                    Throw New ExceptionAnnulation("LocaOne : " & strNomFonction & " : Echec : " & SBOcomp.GetLastErrorDescription, False)
                Else
                    ' Only when the replacing card had a warranty contract is it rebuilt from
                    ' colfsc_G_FEremplacante.
                    If intContractGarantieFEr <> -1 Then
                        SBOTools.AddLog(strNomFonction & " : Relinkage manuel du CS " & intContractGarantieFEr.ToString, clsSBOTools.csCategories.csFunction)
                        oCSGar.GetByKey(intContractGarantieFEr)
                        oCSGar.ContractType = BoContractTypes.ct_SerialNumber
                        For Each FELfsc_G As String In colfsc_G_FEremplacante
                            rec.DoQuery("select * from OINS where Insid=" & FELfsc_G)
                            If Not rec.EoF Then
                                oCSGar.Lines.InternalSerialNum = rec.Fields.Item("InternalSN").Value
                                oCSGar.Lines.ItemCode = rec.Fields.Item("ItemCode").Value
                                oCSGar.Lines.ItemName = rec.Fields.Item("ItemName").Value
                                oCSGar.Lines.ItemGroup = rec.Fields.Item("ItemGroup").Value
                                oCSGar.Lines.ManufacturerSerialNum = rec.Fields.Item("manufSN").Value
                                If oCSGar.Lines.Count < colfsc_G_FEremplacante.Count Then
                                    oCSGar.Lines.Add()
                                End If

                            End If
                        Next
                        If oCSGar.Update <> 0 Then
                            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, clsSBOTools.csCategories.csModule, False, "Opération annulée")
                            Throw New ExceptionAnnulation("LocaOne : " & strNomFonction & " : Echec : " & SBOcomp.GetLastErrorDescription, False)
                        End If


                    End If
                End If
            End If
        End If
        ' Same relinking logic for the replacing card's warranty contract.
        If AncienContratGarantieFEremplacante <> -1 Then
            If InfosCSs.ContainsKey(intContractGarantieFEp) Then
                SBOTools.AddLog(strNomFonction & " : Relinkage auto du CS " & intContractGarantieFEp.ToString, clsSBOTools.csCategories.csFunction)
                If intContractGarantieFEp <> -1 AndAlso Not SBOTools.ReLinkServiceContract(intContractGarantieFEp) Then
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, clsSBOTools.csCategories.csModule, False, "Opération annulée")
                    Throw New ExceptionAnnulation("LocaOne : " & strNomFonction & " : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", False)
                End If
            Else
                SBOTools.AddLog(strNomFonction & " : Suppression du contrat de garantie créé pour la FE de remplacement", clsSBOTools.csCategories.csFunction)
                ' Here the new contract is deleted without comparing it to the old one.
                SupprimeCS(NouveauContratGarantieFEremplacante, "", "", True, DateTime.MinValue, DateTime.MinValue)


                SBOTools.AddLog(strNomFonction & " : Rétablissment de la FE remplaçante dans l'ancien contrat de garantie", clsSBOTools.csCategories.csFunction)
                ' A fresh service-contract object is fetched before loading the old contract.
                oCSGarfrmp = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)
                oCSGarfrmp.GetByKey(AncienContratGarantieFEremplacante)
                rec.DoQuery("select * from OINS where InsId=" & iFEr2.ToString)

                If Not rec.EoF Then
                    oCSGarfrmp.Lines.InternalSerialNum = rec.Fields.Item("InternalSN").Value
                    oCSGarfrmp.Lines.ItemCode = rec.Fields.Item("ItemCode").Value
                    oCSGarfrmp.Lines.ItemName = rec.Fields.Item("ItemName").Value
                    oCSGarfrmp.Lines.ItemGroup = rec.Fields.Item("ItemGroup").Value
                    oCSGarfrmp.Lines.ManufacturerSerialNum = rec.Fields.Item("manufSN").Value
                End If
                If oCSGarfrmp.Update <> 0 Then
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, clsSBOTools.csCategories.csModule, False, "Opération annulée")
                    Throw New ExceptionAnnulation("LocaOne : " & strNomFonction & " : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", False)
                End If
                SBOTools.colBackupLinkServiceContract.Remove(CStr(intContractGarantieFEr))
                SBOTools.AddLog(strNomFonction & " : Relinkage manuel du CS " & intContractGarantieFEr.ToString & " effectué", clsSBOTools.csCategories.csDetails)

                ' The other cards of this warranty contract are written back with the same
                ' line-count rule as above.
                SBOTools.AddLog(strNomFonction & " : Relinkage manuel du CS " & intContractGarantieFEp.ToString, clsSBOTools.csCategories.csFunction)
                oCSGarfrmp.GetByKey(intContractGarantieFEp)
                oCSGarfrmp.ContractType = BoContractTypes.ct_SerialNumber
                For Each FELfsc_G As String In colfsc_G
                    rec.DoQuery("select * from OINS where Insid=" & FELfsc_G)
                    If Not rec.EoF Then
                        oCSGarfrmp.Lines.InternalSerialNum = rec.Fields.Item("InternalSN").Value
                        oCSGarfrmp.Lines.ItemCode = rec.Fields.Item("ItemCode").Value
                        oCSGarfrmp.Lines.ItemName = rec.Fields.Item("ItemName").Value
                        oCSGarfrmp.Lines.ItemGroup = rec.Fields.Item("ItemGroup").Value
                        oCSGarfrmp.Lines.ManufacturerSerialNum = rec.Fields.Item("manufSN").Value
                        If oCSGarfrmp.Lines.Count < colfsc_G.Count Then
                            oCSGarfrmp.Lines.Add()
                        End If
                    End If
                Next
                If oCSGarfrmp.Update <> 0 Then
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, clsSBOTools.csCategories.csModule, False, "Opération annulée")
                    Throw New ExceptionAnnulation("LocaOne : " & strNomFonction & " : Echec : " & SBOcomp.GetLastErrorDescription, False)
                End If
                ' Once rebuilt by hand, the contract's link backup entry is dropped.
                SBOTools.colBackupLinkServiceContract.Remove(CStr(intContractGarantieFEp))
                SBOTools.AddLog(strNomFonction & " : Relinkage manuel du CS " & intContractGarantieFEp.ToString & " effectué", clsSBOTools.csCategories.csDetails)

            End If
        End If


        ' Runs inside the transaction, before the commit.
        MarkAsUndone()

        'met fin à la transaction
        SBOTools.EndTransaction(BoWfTransOpt.wf_Commit, True, clsSBOTools.csCategories.csModule, False, "Opération annulée")

        ' Attachment removal runs after the commit, so a failure here no longer rolls back the
        ' undo.
        SBOTools.AddLog(strNomFonction & " : Suppression des pièces jointes", clsSBOTools.csCategories.csFunction)

        RemovePJ()

        ' Drops the link backup entries of the rental contract and both cards, keyed by ID as a
        ' string.
        SBOTools.colBackupLinkServiceContract.Remove(CStr(iFEp))
        SBOTools.colBackupLinkCustomerEquipmentCard.Remove(CStr(iFEr))
        SBOTools.colBackupLinkCustomerEquipmentCard.Remove(CStr(iFEr2))

        SBOTools.AddLog(strNomFonction & " : Corrige le prochain numéro de contrat de service", clsSBOTools.csCategories.csFunction)
        ' Runs after the commit, so this exception reports an undo that is already saved in the
        ' database.
        If Not SBOTools.CorrectServiceContractNextKey() Then
            SBOTools.SetStatusBarMessage("LocaOne : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Throw New ExceptionAnnulation("L'échange a été annulé, mais la correction des appels de service a échouée. Merci de contacter votre support.", True)
        End If

        SBOTools.AddLog(strNomFonction & " : Annulation de l'échange terminé", clsSBOTools.csCategories.csFunction)
    End Sub

    Public Overrides Function ToString() As String
    End Function
End Class
