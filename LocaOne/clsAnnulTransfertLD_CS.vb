' Undoes a transfer of a rental service contract in the SAP Business One DI API inside one
' transaction. It first collects the equipment cards of the transferred contract and every
' contract that references them. It then unlinks those contracts, restores the cards and contracts
' from data kept by the base class, and relinks them. A partial transfer's new contract is folded
' back into the original, and split warranty contracts are merged back and deleted. Template
' quotations are then rebuilt or cloned, the transaction is committed, and quotation closing,
' attachment removal and contract key correction run afterwards.
Imports LorriNo
Imports LorriNo.SBOTools

''' <summary>
''' Carries the data needed to reverse one transfer. It is serializable so the undo can be stored
''' and replayed later through the constructor that takes SerializationInfo.
''' </summary>
<Serializable()> Friend Class clsAnnulTransfertLD_CS
    Inherits clsAnnulation
    Implements System.Runtime.Serialization.ISerializable
    ''' <summary>
    ''' The original contract number, kept as a string and converted with CInt wherever a key is
    ''' needed.
    ''' </summary>
    Public ContractID As String
    ''' <summary>
    ''' Set only for a partial transfer, where a new contract was created. When it is Nothing, the
    ''' undo works on ContractID alone and no contract is deleted.
    ''' </summary>
    Public NewContractID As String
    ''' <summary>
    ''' The customer code written back to every collected contract.
    ''' </summary>
    Public Client As String
    ''' <summary>
    ''' The DocNum of the quotation that was linked before the transfer. It is matched against
    ''' OQUT.DocNum, not DocEntry.
    ''' </summary>
    Public AncienDevis As String
    ''' <summary>
    ''' Holds the values that are read back into the quotation: CardCode, ShipToCode,
    ''' U_IXVINOR_Chantier, Address2 and, optionally, U_MARCHE. When it is Nothing, the old
    ''' quotation is cloned instead of updated.
    ''' </summary>
    Public InfosDevis As Hashtable
    ''' <summary>
    ''' Keys are the warranty contracts created by splitting, and values are the warranty contracts
    ''' they were split from. For example, "140" -&gt; "88" means the lines of 140 go back into 88.
    ''' </summary>
    Public ContratsGarantiesScindés As Hashtable

    Public Sub New()
        ' The deserialization constructor does not pass through here, so its operation type comes
        ' only from the base data.
        TypeOperation = clsAnnulation.enTypeOperation.TransfertLD_CS
    End Sub

    Public Overrides Sub DoAnnulation()
        Dim colDocTransf As New Collection
        Dim colCusEqu As New Collection
        Dim ContractNumToFind As Integer
        Dim lRetCode As Integer
        Dim oServContract As SAPbobsCOM.ServiceContracts
        Dim LogDebutFin As String
        Dim rs, rs2 As SAPbobsCOM.Recordset
        Dim CS As String
        Dim sQuotenum As String
        Dim myQuotation As SAPbobsCOM.Documents
        Dim myQuotationNum As String

        ' The label goes only into log lines and some messages. Several error texts keep the fixed
        ' "TransfertLD_CS_Annulation" prefix whatever the type.
        If TypeOperation = clsAnnulation.enTypeOperation.TransfertCG_CS Then
            LogDebutFin = "TransfertCG_CS_Annulation"
        Else
            LogDebutFin = "TransfertLD_CS_Annulation"
        End If

        AddLog(LogDebutFin & " : Début", enSBO_PriorityMsgType.enPRTY_LOG_INF)
        rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oServContract = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        ' From here until the commit, every failure path calls EndTransaction with wf_RollBack
        ' before throwing. Nothing done earlier in the method persists unless the whole sequence
        ' succeeds.
        StartTransaction()

        ' A service call on the contract blocks the undo before any data is read or changed.
        If checkServicesCallsOnCS(ContractID.ToString) Then
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enSBO_PriorityMsgType.enPRTY_LOG_ERR, False, "Opération annulée")
            Throw New ExceptionAnnulation(LogDebutFin & " : Validation impossible, un appel de service existe sur ce contrat", False)
        End If

        ' The equipment cards to move back are taken from the new contract when one exists,
        ' because a partial transfer moved them there.
        If Not NewContractID Is Nothing Then
            ContractNumToFind = CInt(NewContractID)
        Else
            ContractNumToFind = CInt(ContractID)
        End If
        ' GROUP BY makes each InsID appear once, which matters because colCusEqu uses the InsID as
        ' its key and a duplicate key would raise. For example, contract 135 with lines for cards
        ' 7, 7 and 9 yields 7 and 9.
        rs.DoQuery("SELECT  InsID FROM CTR1 WHERE ContractID=" & ContractNumToFind.ToString & " group by InsID")
        While Not rs.EoF
            'Collecte des FE devant être transférées
            colCusEqu.Add(rs.Fields.Item("InsID").Value.ToString, rs.Fields.Item("InsID").Value.ToString)
            ' Finds every contract, including the original and any warranty contracts, that
            ' references the card. All of them must be unlinked and restored together.
            rs2.DoQuery("SELECT ContractID FROM CTR1 WHERE InsID=" & rs.Fields.Item("InsID").Value.ToString & " group by contractID")

            While Not rs2.EoF
                'Collecte des cs de location d'origine pour les FE
                If Not colDocTransf.Contains(rs2.Fields.Item("ContractID").Value) Then
                    colDocTransf.Add(rs2.Fields.Item("ContractID").Value, rs2.Fields.Item("ContractID").Value)
                End If
                rs2.MoveNext()
            End While

            rs.MoveNext()
        End While

        'Délinkage des contrats de service
        SBOTools.AddLog(LogDebutFin & " : Délinkage", enSBO_PriorityMsgType.enPRTY_LOG_INF)
        ' Unlinking runs before any card or contract is modified. The restores below therefore
        ' happen while the contracts are detached, and the relinking comes only after.
        For Each CS In colDocTransf
            If Not SBOTools.UnLinkServiceContract(CS) Then
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enSBO_PriorityMsgType.enPRTY_LOG_ERR, False, "Opération annulée")
                Throw New ExceptionAnnulation("TransfertLD_CS_Annulation : Erreur lors du délinkage du contrat " & CS.ToString & " : " & SBOTools.LastErrorString, False)
            End If
        Next

        SBOTools.AddLog(LogDebutFin & " : restauration des infos FE", enSBO_PriorityMsgType.enPRTY_LOG_INF)
        For Each equ As String In colCusEqu
            ' TransfertLD_majFE throws on its own failure, so this False branch is only a second
            ' guard.
            If Not TransfertLD_majFE(CInt(equ)) Then
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enSBO_PriorityMsgType.enPRTY_LOG_ERR, False, "Opération annulée")
                Throw New ExceptionAnnulation(LogDebutFin & " : Erreur lors de la mise à jour de la FE " & equ.ToString & " : " & SBOcomp.GetLastErrorDescription, False)
            End If
        Next

        'Modification des anciens CS rétablissement des infos initiales de NumDevis et CardCode
        For Each CS In colDocTransf
            SBOTools.AddLog(LogDebutFin & " : Restauration des infos du CS " & CS, enSBO_PriorityMsgType.enPRTY_LOG_INF)
            ' Each collected contract gets the original customer back and the fields saved in
            ' InfosCSs, keyed by the integer contract number. The lookup expects an entry for
            ' every contract found in the first step.
            If oServContract.GetByKey(CS) Then
                oServContract.CustomerCode = Client

                RestoreInfoCS(oServContract, CType(InfosCSs.Item(CInt(CS)), InfosCS))

                lRetCode = oServContract.Update()

                If lRetCode <> 0 Then
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enSBO_PriorityMsgType.enPRTY_LOG_ERR, False, "Opération annulée")
                    Throw New ExceptionAnnulation("TransfertLD_CS_Annulation : Erreur lors de la mise à jour du contrat " & CS.ToString & " : " & SBOcomp.GetLastErrorDescription, False)
                End If
            Else
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enSBO_PriorityMsgType.enPRTY_LOG_ERR, False, "Opération annulée")
                Throw New ExceptionAnnulation("TransfertLD_CS_Annulation : Erreur lors de la modification du contrat : contrat " & CS.ToString & " inaccessible.", False)
            End If
        Next

        SBOTools.AddLog(LogDebutFin & " : Relinkage...", enSBO_PriorityMsgType.enPRTY_LOG_INF)
        For Each CS In colDocTransf
            ' In a partial transfer the new contract is not relinked. For example, with ContractID
            ' 120 and NewContractID 135, contract 120 gets one new line per card from colCusEqu,
            ' built from OINS, and 135 is deleted. Every other contract in the list, such as 120
            ' itself, goes through ReLinkServiceContract.
            If Not NewContractID Is Nothing AndAlso CS = NewContractID Then
                'Suppression du CS créer
                'L'ancien CS recoit toutes les FE
                If oServContract.GetByKey(CInt(ContractID)) Then
                    For Each kvp As String In colCusEqu
                        AddLog(LogDebutFin & " : Relinkage Manuel du CS " & CS & " : ajout de la FE " & kvp, enSBO_PriorityMsgType.enPRTY_LOG_INF)
                        rs2.DoQuery("Select * from OINS where InsId=" & kvp.ToString)
                        If Not rs2.EoF Then
                            ' Each line copies the item and both serial numbers from the equipment
                            ' card. A card missing from OINS is skipped without error.
                            oServContract.Lines.Add()
                            oServContract.Lines.ItemName = rs2.Fields.Item("ItemName").Value.ToString
                            oServContract.Lines.ItemCode = rs2.Fields.Item("ItemCode").Value.ToString
                            oServContract.Lines.ItemGroup = CInt(rs2.Fields.Item("ItemGroup").Value.ToString)
                            oServContract.Lines.InternalSerialNum = rs2.Fields.Item("InternalSN").Value.ToString
                            oServContract.Lines.ManufacturerSerialNum = rs2.Fields.Item("manufSN").Value.ToString

                        End If
                    Next
                    SBOTools.AddLog(LogDebutFin & " : nettoyage de colBackupLinkServiceContract pour " & CS, enSBO_PriorityMsgType.enPRTY_LOG_INF)
                    ' The new contract's entry is removed from colBackupLinkServiceContract before
                    ' it is deleted. The collection is checked by key first, so a missing entry is
                    ' not an error.
                    If SBOTools.colBackupLinkServiceContract.Contains(NewContractID) Then SBOTools.colBackupLinkServiceContract.Remove(NewContractID.ToString)
                    If oServContract.Update() <> 0 Then
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enSBO_PriorityMsgType.enPRTY_LOG_ERR, False, "Opération annulée")
                        Throw New ExceptionAnnulation(LogDebutFin & " : Erreur lors de la réintégration des FE du nouveau contrat (n°" & NewContractID & ") à l'ancien (n°" & ContractID & ") : " & SBOcomp.GetLastErrorDescription, False)
                    Else
                        'Suppression du nouveau contrat de service créer
                        SupprimeCS(CInt(NewContractID), "", "", True, Date.MinValue, Date.MinValue)
                        AddLog("Réintégration des FE du nouveau contrat (n°" & NewContractID & ") à l'ancien (n°" & ContractID & ") effectuée", enSBO_PriorityMsgType.enPRTY_LOG_DEF)
                    End If
                Else
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enSBO_PriorityMsgType.enPRTY_LOG_ERR, False, "Opération annulée")
                    Throw New ExceptionAnnulation(LogDebutFin & " : Erreur lors de la réintégration des FE du nouveau contrat (n°" & NewContractID & ") à l'ancien contrat(n°" & ContractID & ") : contrat inaccessible", False)
                End If
            Else
                SBOTools.AddLog(LogDebutFin & " : Relinkage automatique du CS " & CS, enSBO_PriorityMsgType.enPRTY_LOG_INF)
                ' ReLinkServiceContract reports failure through its return value and
                ' LastErrorString, and the whole undo then rolls back.
                If Not SBOTools.ReLinkServiceContract(CS) Then
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enSBO_PriorityMsgType.enPRTY_LOG_ERR, False, "Opération annulée")
                    Throw New ExceptionAnnulation("TransfertLD_CS_Annulation : Erreur lors du relinkage du contrat " & CS.ToString & " : " & SBOTools.LastErrorString, False)
                End If
            End If
        Next

        SBOTools.AddLog(LogDebutFin & " : Réintégration des FE dans leur contrat de garantie initial si de nouveaux contrat ont été créés", enSBO_PriorityMsgType.enPRTY_LOG_INF)
        'Regroupement des FE devant être transférées
        For Each CSG As String In ContratsGarantiesScindés.Keys
            If oServContract.GetByKey(CInt(ContratsGarantiesScindés.Item(CSG))) Then
                rs.DoQuery("Select InsID from CTR1 where contractID =" & CSG)
                While Not rs.EoF
                    ' Unlike the relinking above, the line is added before the OINS lookup. A card
                    ' that is not found still leaves an added line without item data.
                    oServContract.Lines.Add()
                    AddLog(LogDebutFin & " : réintégration de la FE " & rs.Fields.Item(0).Value.ToString & " au contrat " & CSG, enSBO_PriorityMsgType.enPRTY_LOG_INF)
                    rs2.DoQuery("Select * from OINS where InsId=" & rs.Fields.Item(0).Value.ToString)
                    If Not rs2.EoF Then
                        oServContract.Lines.ItemName = rs2.Fields.Item("ItemName").Value.ToString
                        oServContract.Lines.ItemCode = rs2.Fields.Item("ItemCode").Value.ToString
                        oServContract.Lines.ItemGroup = CInt(rs2.Fields.Item("ItemGroup").Value.ToString)
                        oServContract.Lines.InternalSerialNum = rs2.Fields.Item("InternalSN").Value.ToString
                        oServContract.Lines.ManufacturerSerialNum = rs2.Fields.Item("manufSN").Value.ToString
                    End If
                    rs.MoveNext()
                End While
                ' Update's return code is ignored. Success is judged instead by GetLastErrorCode
                ' on the company object.
                oServContract.Update()

                If SBOcomp.GetLastErrorCode = 0 Then
                    AddLog("Réintégration des FE du nouveau contrat de garantie (n°" & CSG & ") à l'ancien (n°" & ContratsGarantiesScindés.Item(CSG).ToString & ")  effectué", enSBO_PriorityMsgType.enPRTY_LOG_DEF)
                Else
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enSBO_PriorityMsgType.enPRTY_LOG_ERR, False, "Opération annulée")
                    Throw New ExceptionAnnulation(LogDebutFin & " : Erreur lors de la réintégration des FE du nouveau contrat de garantie (n°" & CSG & ") à l'ancien contrat(n°" & ContratsGarantiesScindés.Item(CSG).ToString & ") : " & SBOcomp.GetLastErrorDescription, False)
                End If
            Else
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enSBO_PriorityMsgType.enPRTY_LOG_ERR, False, "Opération annulée")
                Throw New ExceptionAnnulation(LogDebutFin & " : Erreur lors de la réintégration des FE du nouveau contrat de garantie (n°" & CSG & ") à l'ancien contrat(n°" & ContratsGarantiesScindés.Item(CSG).ToString & ") : Contrat inaccessible", False)
            End If
            ' This is reached only when the merge above did not throw, so a warranty contract is
            ' never deleted before its cards are moved back.
            SupprimeCS(CInt(CSG), LogDebutFin, "", True, Date.MinValue, Date.MinValue)
        Next


        ''Fermeture du devis modèle sur base du CS qui lui est relié
        Dim colQuot As New Collection
        ' Quotations are rebuilt only for a rental transfer. A TransfertCG_CS undo skips this
        ' whole block.
        If TypeOperation = clsAnnulation.enTypeOperation.TransfertLD_CS Then
            If Not InfosDevis Is Nothing Then
                ' Modification du devis du nouveau contrat avec les infos du Contrat d'origine
                rs.DoQuery("SELECT Code, U_NUMDEVIS FROM [@IXVINOR_CONTRATSERVICE] WHERE Code=" & ContractNumToFind.ToString)
                While Not rs.EoF
                    ' A quotation number that differs from the old one means the transfer produced
                    ' its own template quotation, and that quotation is queued for closing.
                    If AncienDevis <> rs.Fields.Item("U_NUMDEVIS").Value.ToString Then
                        AddLog(LogDebutFin & " : Nouveau devis créer : Clôture du devis modèle (UI)", enSBO_PriorityMsgType.enPRTY_LOG_INF)
                        colQuot.Add(rs.Fields.Item("U_NUMDEVIS").Value.ToString)
                    End If
                    sQuotenum = ""
                    ' If the old DocNum is not found, sQuotenum stays empty and is passed as such
                    ' to QuotationSuperUpdate.
                    rs2.DoQuery("Select DocEntry, DocStatus from OQUT where DocNum='" & AncienDevis & "'")
                    If Not rs2.EoF Then
                        If rs2.Fields.Item(1).Value.ToString = "C" Then
                            AddLog(LogDebutFin & " : Ancien devis dupliqué car Cloturé", enSBO_PriorityMsgType.enPRTY_LOG_INF)
                            ' A closed quotation cannot be reused, so a copy is made in the
                            ' template numbering series. Its DocEntry becomes the quotation to
                            ' update.
                            sQuotenum = SBOTools.DuplicateClosedQuotations(rs2.Fields.Item(0).Value.ToString, GetSoucheDevisModele("U_Souche"), True)
                            If sQuotenum = "" Then
                                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enSBO_PriorityMsgType.enPRTY_LOG_ERR, False, "Opération annulée")
                                Throw New ExceptionAnnulation(LogDebutFin & " : Impossible de modifier le devis modèle avec les anciennes valeurs (" & SBOTools.LastErrorString & ")", False)
                            End If
                        Else
                            AddLog(LogDebutFin & " : Ancien devis conservé", enSBO_PriorityMsgType.enPRTY_LOG_INF)
                            sQuotenum = (rs2.Fields.Item(0).Value.ToString)
                        End If
                    End If

                    AddLog(LogDebutFin & " : modification du devis", enSBO_PriorityMsgType.enPRTY_LOG_INF)
                    ' The result is a DocEntry: it is used with GetByKey and matched against
                    ' OQUT.DocEntry below. Customer, ship-to and site values come from InfosDevis.
                    myQuotationNum = SBOTools.QuotationSuperUpdate(sQuotenum, InfosDevis.Item("CardCode").ToString, True, True, InfosDevis.Item("ShipToCode").ToString, "U_IXVINOR_Chantier", InfosDevis.Item("U_IXVINOR_Chantier").ToString, GetSoucheDevisModele("U_Souche"), True, False, "", "")
                    ' The line-level site update runs only when a DocEntry was returned, because
                    ' OrElse stops at the empty check.
                    If myQuotationNum = "" OrElse UpdateQuotationLineChantierByDocEntry(CInt(myQuotationNum)) = False Then
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enSBO_PriorityMsgType.enPRTY_LOG_ERR, False, "Opération annulée")
                        Throw New ExceptionAnnulation(LogDebutFin & " : Impossible de modifier le devis modèle avec les anciennes valeurs (" & SBOTools.LastErrorString & ")", False)
                    End If
                    ' When the update produced a different quotation, the one it replaced is
                    ' closed inside the transaction, after looking up its DocNum.
                    If myQuotationNum <> sQuotenum Then
                        rs2.DoQuery("select DocNum from OQUT where DocEntry='" & sQuotenum & "'")
                        frmDevis.CloseDevis(rs2.Fields.Item(0).Value.ToString)
                    End If
                    myQuotation = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
                    ' Header fields not covered by QuotationSuperUpdate are set here. U_MARCHE is
                    ' written only when it was saved.
                    If myQuotation.GetByKey(CInt(myQuotationNum)) Then
                        myQuotation.Address2 = CStr(InfosDevis.Item("Address2"))
                        If InfosDevis.ContainsKey("U_MARCHE") Then myQuotation.UserFields.Fields.Item("U_MARCHE").Value = InfosDevis.Item("U_MARCHE")
                        If (myQuotation.Update() <> 0) Then
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enSBO_PriorityMsgType.enPRTY_LOG_ERR, False, "Opération annulée")
                            Throw New ExceptionAnnulation(LogDebutFin & " : Impossible de modifier le devis modèle avec les anciennes valeurs (" & SBOcomp.GetLastErrorDescription & ")", False)
                        End If
                    End If
                    'Mise à jour du contrat avec le nouveau devis
                    rs2.DoQuery("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS=(select DocNum from OQUT where DocEntry='" & myQuotationNum & "') WHERE Code=" & rs.Fields.Item("Code").Value.ToString)
                    rs.MoveNext()
                End While
            Else
                ' Si aucun devis pour le nouveau contrat 
                If Not NewContractID Is Nothing Then
                    ' In this branch the new contract's quotation is queued for closing and its
                    ' reference is cleared. No updated quotation is assigned to it.
                    rs2.DoQuery("Select U_NUMDEVIS from [@IXVINOR_CONTRATSERVICE] WHERE Code=" & NewContractID)
                    If Not rs2.EoF Then
                        colQuot.Add(rs2.Fields.Item(0).Value.ToString)
                        rs2.DoQuery("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS='' WHERE Code=" & NewContractID)
                    End If
                End If
                rs2.DoQuery("Select U_NUMDEVIS from [@IXVINOR_CONTRATSERVICE] WHERE Code=" & ContractID)
                If Not rs2.EoF Then
                    colQuot.Add(rs2.Fields.Item(0).Value.ToString)
                End If
                ' AncienDevis has its quotes doubled for SQL here only. The query expects the old
                ' quotation to exist, because the first field is read without an EoF check.
                rs2.DoQuery("Select DocEntry from OQUT where DocNum='" & Replace(AncienDevis, "'", "''") & "'")
                Dim CloneDocNum As String = SBOTools.DuplicateClosedQuotations(CInt(rs2.Fields.Item(0).Value.ToString), GetSoucheDevisModele("U_Souche"), True)
                If CloneDocNum = "" Then
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enSBO_PriorityMsgType.enPRTY_LOG_ERR, False, "Opération annulée")
                    Throw New ExceptionAnnulation(LogDebutFin & " : Impossible de modifier le devis modèle avec les anciennes valeurs (" & SBOTools.LastErrorString & ")", False)
                End If
                ' The returned value is matched as a DocEntry, and the contract stores that
                ' quotation's DocNum.
                rs2.DoQuery("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS=(select DocNum from OQUT where DocEntry='" & CloneDocNum & "') WHERE Code=" & ContractID)
            End If
        End If
        ' Marks the operation as undone before the commit, so the mark is kept or lost together
        ' with the restored data.
        MarkAsUndone()

        'Finalisation de la transaction
        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, enSBO_PriorityMsgType.enPRTY_LOG_ERR, False, "Opération annulée")
        Dim colqoutDocnum As String
        ' These quotation closings run after the commit. A failure here no longer rolls back the
        ' restored contracts and cards.
        For Each colqoutDocnum In colQuot
            frmDevis.CloseDevis(colqoutDocnum)
        Next

        AddLog(LogDebutFin & " : Suppression des PJ", enSBO_PriorityMsgType.enPRTY_LOG_DEF)
        ' Attachments are removed only once the undo is committed.
        RemovePJ()

        AddLog(LogDebutFin & " : Corrige le prochain numéro de contrat de service", enSBO_PriorityMsgType.enPRTY_LOG_DEF)
        ' This failure is raised after the commit, so the undo itself stays in place. The
        ' exception is the only one built with True as its second argument.
        If Not SBOTools.CorrectServiceContractNextKey() Then
            SBOTools.SetStatusBarMessage("LocaOne : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Throw New ExceptionAnnulation("Le transfert du contrat a été annulé, mais la correction des appels de service a échouée. Merci de contacter votre support.", True)
        End If

        SBOTools.AddLog(LogDebutFin & " : transfert annulé", enSBO_PriorityMsgType.enPRTY_LOG_INF)
    End Sub

    ''' <summary>
    ''' Builds the text describing the undo, with an extra line when a partial transfer's new
    ''' contract will be deleted.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder
        sb.Append("Transfert du contrat de location n°")
        sb.Append(ContractID)
        sb.Append(" qui appratenais à ")
        sb.Append(Client)
        If Not NewContractID Is Nothing Then
            sb.Append(vbCrLf)
            sb.Append("(Transfert partiel : le contrat créer (n°" & NewContractID & ") va être supprimé)")
        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Restores one equipment card from the values saved in InfosFEs, keyed by InsID. It rolls back
    ''' and throws on a failed update, so it returns only True.
    ''' </summary>
    Private Function TransfertLD_majFE(ByVal InsID As Integer) As Boolean
        Dim oCustomerEquipmentCards As SAPbobsCOM.CustomerEquipmentCards = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
        Dim lretCode As Integer
        Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        AddLog("TransfertLD_majFE(InsID=" & InsID.ToString & ")", enSBO_PriorityMsgType.enPRTY_LOG_INF)

        ' The GetByKey result is not tested, and the restore and update proceed on whatever the
        ' object holds.
        oCustomerEquipmentCards.GetByKey(InsID)
        RestoreInfoFE(oCustomerEquipmentCards, CType(InfosFEs.Item(CInt(InsID)), InfosFE))
        lretCode = oCustomerEquipmentCards.Update()
        If lretCode <> 0 Then
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enSBO_PriorityMsgType.enPRTY_LOG_ERR, False, "Opération annulée")
            Throw New ExceptionAnnulation("TransfertLD_majFE(InsID=" & InsID.ToString & ") : La mise à jour a échouée : " & SBOTools.LastErrorString, False)
        End If
        AddLog("TransfertLD_majFE(InsID=" & InsID.ToString & ") : Ok", enSBO_PriorityMsgType.enPRTY_LOG_DEF)
        Return True
    End Function

    ''' <summary>
    ''' Writes the base data first and then the six fields of this class. Any error is replaced by
    ''' an exception with a fixed message.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Try
            MyBase.GetObjectData(info, context)
            info.AddValue("ContractID", ContractID)
            info.AddValue("NewContractID", NewContractID)
            info.AddValue("Client", Client)
            info.AddValue("AncienDevis", AncienDevis)
            info.AddValue("InfosDevis", InfosDevis)
            info.AddValue("ContratsGarantiesScindés", ContratsGarantiesScindés)

        Catch ex As Exception
            Throw New System.Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    ''' <summary>
    ''' Reads back what GetObjectData wrote, after the base constructor has read its own part.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        ' Any other read error is swallowed. Fields after the failing one keep their default
        ' values, including Nothing for the two Hashtables.
        Try
            ContractID = info.GetString("ContractID")
            ' The inner Try lets NewContractID stay Nothing when it cannot be read, which is the
            ' state that means a full transfer.
            Try
                NewContractID = info.GetString("NewContractID")

            Catch ex As Exception
            End Try
            Client = info.GetString("Client")
            AncienDevis = info.GetString("AncienDevis")
            InfosDevis = CType(info.GetValue("InfosDevis", Type.GetType("System.Collections.Hashtable")), Hashtable)
            ContratsGarantiesScindés = CType(info.GetValue("ContratsGarantiesScindés", Type.GetType("System.Collections.Hashtable")), Hashtable)

        Catch ex As Exception

        End Try
    End Sub
End Class
