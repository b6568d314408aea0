' Undoes a transfer of a rental service contract to another customer: it gives the involved
' service contracts back their customer and saved data, puts the equipment cards (InsID) back
' where they were, and deletes any contracts the transfer created. DoAnnulation runs one SBO
' transaction in this order: check for service calls, collect cards and contracts, unlink, restore
' the cards through TransfertCE_majFE, restore the contracts, relink or merge back, fold split
' warranty contracts back, optionally rebuild the quotation, then commit. Each failure inside the
' transaction rolls back before throwing ExceptionAnnulation. GetObjectData and the serialization
' constructor save and reload the public fields so the cancellation can be stored and run later.
Imports System.Runtime.Serialization
Imports LorriNo

<Serializable()> _
    Friend Class clsAnnulTransfertCE_CS
    Inherits clsAnnulation
    Implements ISerializable


    ''' <summary>
    ''' Key of the contract selected for the transfer, kept as a string; it is converted to an
    ''' integer where it reaches FirstContractID or GetByKey, so a non-numeric value fails there.
    ''' </summary>
    Public ContractID As String
    ''' <summary>
    ''' Nothing means the whole contract was transferred; both DoAnnulation and ToString branch on
    ''' this, and a non-Nothing value is used as the starting contract for the card lookup.
    ''' </summary>
    Public NewContractID As String ' si transfert partiel et création d'un contrat de service
    ''' <summary>
    ''' Customer code written back to every contract found by DoAnnulation.
    ''' </summary>
    Public Client As String
    ''' <summary>
    ''' Quotation number from before the transfer; the InfosDevis branch looks it up by DocNum,
    ''' while the other branch passes CInt of it to DuplicateClosedQuotations.
    ''' </summary>
    Public AncienDevis As String
    ''' <summary>
    ''' Saved quotation header values; the code reads the keys CardCode, ShipToCode,
    ''' U_IXVINOR_Chantier and Address2, and U_MARCHE only when that key is present.
    ''' </summary>
    Public InfosDevis As Hashtable
    ''' <summary>
    ''' Maps each warranty contract created by splitting (key) to the contract it was split from
    ''' (value); DoAnnulation moves the cards of each key contract into its value contract, then
    ''' deletes the key contract.
    ''' </summary>
    Public ContratsGarantiesScindés As Hashtable

    ''' <summary>
    ''' Tags the instance with TransfertCE_CS so the base class can tell which kind of cancellation
    ''' it holds.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        MyBase.TypeOperation = clsAnnulation.enTypeOperation.TransfertCE_CS
    End Sub

    ''' <summary>
    ''' Every validation or update error inside the transaction rolls it back and throws, so nothing
    ''' is half restored. The work done after the commit (closing quotations, removing attachments,
    ''' fixing the next contract key) is not covered by that rollback.
    ''' </summary>
    Public Overrides Sub DoAnnulation()
        Dim TransfertCS As Collection = New Collection
        Dim col_Insts As Collection = New Collection
        Dim FirstContractID As Integer
        Dim curContractID As String
        Dim Retour As Integer
        Dim Rset, Rset2 As SAPbobsCOM.Recordset
        Dim CS As SAPbobsCOM.ServiceContracts
        Dim ContractToUnlink As String
        Dim NewDevis As String
        Dim colAncienDevis As Collection

        Dim strSource As String = "TransfertCE_CS_Annulation"

        SBOTools.AddLog(strSource & " : Début", SAPbobsCOM.BoMessageTime.bmt_Short)
        ' Two recordsets are reused across all steps: Rset drives the outer loops and Rset2 serves
        ' the inner queries, so an inner query must never run on Rset.
        Rset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Rset2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        CS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

        SBOTools.StartTransaction()

        ' The whole cancellation is refused if checkServicesCallsOnCS reports service calls on the
        ' initial contract; see the Else branch at the end.
        If Not checkServicesCallsOnCS(ContractID.ToString) Then
            If NewContractID Is Nothing Then
                ' For a partial transfer the cards sit in the new contract, so the search starts
                ' there; the string key is implicitly converted to Integer.
                FirstContractID = ContractID
            Else
                FirstContractID = NewContractID
            End If

            ' Returns each InsID of the starting contract once. For each card, a second query
            ' collects every contract that also holds it. Example: contract 12 holds cards 5 and
            ' 7, and card 5 also sits in contract 30, so TransfertCS ends as {12, 30}.
            Rset.DoQuery("SELECT InsID FROM CTR1 WHERE ContractID=" & FirstContractID.ToString & " group by InsID")
            While Not Rset.EoF
                If Not col_Insts.Contains(Rset.Fields.Item("InsID").Value.ToString) Then
                    col_Insts.Add(Rset.Fields.Item("InsID").Value.ToString, Rset.Fields.Item("InsID").Value.ToString, , )
                End If
                ' Récupérer les ID de contrats
                Rset2.DoQuery("SELECT ContractID FROM CTR1 WHERE InsID=" & Rset.Fields.Item("InsID").Value.ToString & " group by contractID")
                While Not Rset2.EoF
                    ' The contract ID string is the collection key, so a contract shared by
                    ' several cards is added only once.
                    If Not TransfertCS.Contains(Rset2.Fields.Item("ContractID").Value.ToString) Then TransfertCS.Add(Rset2.Fields.Item("ContractID").Value, Rset2.Fields.Item("ContractID").Value.ToString)
                    Rset2.MoveNext()
                End While
                Rset.MoveNext()
            End While

            ' Délink
            SBOTools.AddLog(strSource & " : Délinkage", SAPbobsCOM.BoMessageTime.bmt_Short)
            ' All contracts are unlinked before any card or contract is updated below.
            For Each ContractToUnlink In TransfertCS
                If Not SBOTools.UnLinkServiceContract(ContractToUnlink) Then
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True)
                    Throw New ExceptionAnnulation(strSource & " : Erreur lors du délinkage du contrat " & ContractToUnlink.ToString & " : " & SBOTools.LastErrorString)

                End If
            Next

            ' Si la FE est déplacé vers un nouveau CS, on réinserre son ancien ID
            SBOTools.AddLog(strSource & " : restauration des infos FE", SAPbobsCOM.BoMessageTime.bmt_Short)
            For Each BLID As String In col_Insts
                ' TransfertCE_majFE either returns True or rolls back and throws its own
                ' exception, so a card failure surfaces with its message.
                If Not TransfertCE_majFE(BLID) Then
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True)
                    Throw New ExceptionAnnulation(strSource & " : Erreur lors de la mise à jour de la FE " & BLID.ToString() & " : " & SBOcomp.GetLastErrorDescription)
                End If

            Next

            ' Puis on restaure les infos du CS
            SBOTools.AddLog(strSource & " : Restauration des infos CS", SAPbobsCOM.BoMessageTime.bmt_Short)
            For Each curContractID In TransfertCS
                ' The string key is converted for GetByKey. The same CS object is reloaded for
                ' each contract, and its saved data is looked up in InfosCSs by integer key.
                If CS.GetByKey(curContractID) Then
                    CS.CustomerCode = Client
                    RestoreInfoCS(CS, InfosCSs(CInt(curContractID)))
                    Retour = CS.Update()
                    If Retour <> 0 Then
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True)
                        'Transaction sur la table en cours (Supprimée ici), donc ont ne peut plus lire la table à partir de ce point la où l'objet utilisé est une string.
                        Throw New ExceptionAnnulation(strSource & " : Erreur lors de la mise à jour du contrat " & CStr(curContractID).ToString() & " : " & SBOcomp.GetLastErrorDescription)
                    End If
                Else
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True)
                    Throw New ExceptionAnnulation(strSource & " : Erreur lors de la modification du contrat : contrat " & CStr(curContractID).ToString() & " inaccessible.")
                End If
            Next


            ' Si les FE ont été placé dans un nouveau CS, il faut les remettre dans l'ancien (celui initialement sélectionné)
            ' Puis les relinker
            SBOTools.AddLog(strSource & " : Relinkage", SAPbobsCOM.BoMessageTime.bmt_Short)

            ' Each collected contract is relinked, except the contract created by a partial
            ' transfer. That one is emptied back into the initial contract and then deleted.
            For Each RelinkContractID As String In TransfertCS
                If Not NewContractID Is Nothing AndAlso RelinkContractID = NewContractID Then  ' Si on est dans le cas d'un transfert de chantier, il faut remettre les FE qui ont été placés dans le CS dans l'initial

                    If CS.GetByKey(ContractID) Then ' contrat initial

                        For Each BLID As String In col_Insts
                            ' Returns the card only if the initial contract does not already
                            ' contain it, so re-adding never duplicates a line.
                            Rset2.DoQuery("Select * from OINS where InsId=" & BLID.ToString & " and InsId not in(select InsId from CTR1 where ContractId='" & CS.ContractID.ToString & "')")
                            If Not Rset2.EoF Then
                                ' Lines.Add appends a line and moves the cursor to it; the
                                ' following assignments fill that new line from the OINS row.
                                CS.Lines.Add()
                                CS.Lines.ItemName = Rset2.Fields.Item("ItemName").Value.ToString
                                CS.Lines.ItemCode = Rset2.Fields.Item("ItemCode").Value.ToString
                                CS.Lines.ItemGroup = CInt(Rset2.Fields.Item("ItemGroup").Value.ToString)
                                CS.Lines.InternalSerialNum = Rset2.Fields.Item("InternalSN").Value.ToString
                                CS.Lines.ManufacturerSerialNum = Rset2.Fields.Item("manufSN").Value.ToString
                            End If
                        Next

                        ' The new contract is about to be deleted, so its entry is dropped from
                        ' SBOTools.colBackupLinkServiceContract.
                        If SBOTools.colBackupLinkServiceContract.Contains(NewContractID) Then
                            SBOTools.colBackupLinkServiceContract.Remove(NewContractID.ToString)
                        End If
                        ' The new contract is deleted only after the initial contract has been
                        ' saved successfully.
                        If CS.Update() = 0 Then
                            SupprimeCS(CInt(NewContractID))
                            SBOTools.AddLog("Réintégration des FE du nouveau contrat (n°" & NewContractID & ") à l'ancien (n°" & ContractID & ") effectuée", SAPbobsCOM.BoMessageTime.bmt_Medium)
                        Else
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True)
                            Throw New ExceptionAnnulation(strSource & " : Erreur lors de la réintégration des FE du nouveau contrat (n°" & NewContractID & ") à l'ancien (n°" & ContractID & ") : " & SBOcomp.GetLastErrorDescription)
                        End If
                    Else
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True)
                        Throw New ExceptionAnnulation(strSource & " : Erreur lors de la réintégration des FE du nouveau contrat (n°" & NewContractID & ") à l'ancien contrat(n°" & ContractID & ") : contrat inaccessible")
                    End If
                Else ' Relink
                    If Not SBOTools.ReLinkServiceContract(RelinkContractID) Then
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True)
                        Throw New ExceptionAnnulation(strSource & " : Erreur lors du relinkage du contrat " & ContractID.ToString & " : " & SBOTools.LastErrorString)
                    End If
                End If
            Next

            '------------------------------------------------------------------------------
            SBOTools.AddLog(strSource & " : Réintégration des FE dans leur contrat de garantie initial si de nouveaux contrat ont été créés", SAPbobsCOM.BoMessageTime.bmt_Short)
            ' Example: an entry 45 → 20 adds each card of contract 45 as a line of contract 20,
            ' then deletes 45.
            For Each CS_ClefValeur As String In ContratsGarantiesScindés.Keys
                If CS.GetByKey(CInt(ContratsGarantiesScindés(CS_ClefValeur))) Then
                    Rset.DoQuery("Select InsID from CTR1 where contractID =" & CS_ClefValeur)
                    While Not Rset.EoF
                        ' A line is appended for each CTR1 row even when the OINS lookup returns
                        ' nothing; in that case the line keeps its default values.
                        CS.Lines.Add()
                        Rset2.DoQuery("Select * from OINS where InsId=" & Rset.Fields.Item(0).Value.ToString)
                        If Not Rset2.EoF Then
                            CS.Lines.ItemName = Rset2.Fields.Item("ItemName").Value.ToString
                            CS.Lines.ItemCode = Rset2.Fields.Item("ItemCode").Value.ToString
                            CS.Lines.ItemGroup = CInt(Rset2.Fields.Item("ItemGroup").Value.ToString)
                            CS.Lines.InternalSerialNum = Rset2.Fields.Item("InternalSN").Value.ToString
                            CS.Lines.ManufacturerSerialNum = Rset2.Fields.Item("manufSN").Value.ToString
                        End If
                        Rset.MoveNext()
                    End While
                    ' Success is judged from SBOcomp.GetLastErrorCode after the call, not from the
                    ' value returned by Update.
                    CS.Update()
                    If SBOcomp.GetLastErrorCode = 0 Then
                        SBOTools.AddLog("Réintégration des FE du nouveau contrat de garantie (n°" & CS_ClefValeur & ") à l'ancien (n°" & ContratsGarantiesScindés(CS_ClefValeur).ToString & ")  effectué", SAPbobsCOM.BoMessageTime.bmt_Medium)
                    Else
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True)
                        Throw New ExceptionAnnulation(strSource & " : Erreur lors de la réintégration des FE du nouveau contrat de garantie (n°" & CS_ClefValeur & ") à l'ancien contrat(n°" & ContratsGarantiesScindés(CS_ClefValeur).ToString & ") : " & SBOcomp.GetLastErrorDescription)
                    End If
                Else
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True)
                    Throw New ExceptionAnnulation(strSource & " : Erreur lors de la réintégration des FE du nouveau contrat de garantie (n°" & CS_ClefValeur & ") à l'ancien contrat(n°" & ContratsGarantiesScindés(CS_ClefValeur).ToString & ") : Contrat inaccessible")
                End If
                ' Runs for each entry once the else branches above have not thrown, so each split
                ' contract is deleted right after its cards have been merged back.
                SupprimeCS(CInt(CS_ClefValeur), strSource)
            Next

            '-----
            colAncienDevis = New Collection()
            ' Runs only if TypeOperation is TransfertLD_CS; the default constructor sets
            ' TransfertCE_CS, so here it depends on the value TypeOperation holds when
            ' DoAnnulation is called.
            If TypeOperation = clsAnnulation.enTypeOperation.TransfertLD_CS Then

                ' re-créer le devis
                If Not InfosDevis Is Nothing Then
                    ' Each row of the custom contract table for the starting contract holds the
                    ' quotation number currently attached to it.
                    Rset.DoQuery("SELECT Code, U_NUMDEVIS FROM [@IXVINOR_CONTRATSERVICE] WHERE Code=" & FirstContractID.ToString())
                    While Not Rset.EoF
                        ' A quotation that differs from AncienDevis is queued in colAncienDevis
                        ' and only closed after the commit.
                        If AncienDevis <> Rset.Fields.Item("U_NUMDEVIS").Value.ToString Then
                            SBOTools.AddLog(strSource & " : Nouveau devis créer : Clôture du devis modèle (UI)", SAPbobsCOM.BoMessageTime.bmt_Short)
                            colAncienDevis.Add(Rset.Fields.Item("U_NUMDEVIS").Value.ToString(), Nothing, Nothing, Nothing)
                        End If

                        curContractID = ""
                        ' curContractID is reused here to hold the DocEntry of the quotation. A
                        ' closed quotation is duplicated so it can be edited; an open one is
                        ' edited in place. If no quotation matches, curContractID stays empty.
                        Rset2.DoQuery("Select DocEntry, DocStatus from OQUT where DocNum='" & Replace(AncienDevis, "'", "''") & "'")
                        If Not Rset2.EoF Then
                            If Rset2.Fields.Item(1).Value.ToString = "C" Then ' fermé
                                SBOTools.AddLog(strSource & " : Ancien devis dupliqué car Cloturé", SAPbobsCOM.BoMessageTime.bmt_Short)
                                curContractID = SBOTools.DuplicateClosedQuotations(Rset2.Fields.Item(0).Value.ToString, modLocaOne.GetSoucheDevisModele("U_Souche"))
                                If curContractID = "" Then
                                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True)
                                    Throw New ExceptionAnnulation(strSource & " : Impossible de modifier le devis modèle avec les anciennes valeurs (" & SBOTools.LastErrorString & ")")
                                End If
                            Else ' ouvert
                                SBOTools.AddLog(strSource & " : Ancien devis conservé", SAPbobsCOM.BoMessageTime.bmt_Short)
                                curContractID = Rset2.Fields.Item(0).Value.ToString
                            End If
                        End If

                        SBOTools.AddLog(strSource & " : modification du devis", SAPbobsCOM.BoMessageTime.bmt_Short)
                        ' Writes the saved customer, ship-to and site values back into the
                        ' quotation. NewDevis is treated below as a DocEntry and is checked
                        ' against curContractID.
                        NewDevis = SBOTools.QuotationSuperUpdate(curContractID, InfosDevis.Item("CardCode").ToString, True, True, InfosDevis.Item("ShipToCode").ToString, "U_IXVINOR_Chantier", InfosDevis.Item("U_IXVINOR_Chantier").ToString, modLocaOne.GetSoucheDevisModele("U_Souche"))
                        If NewDevis = "" OrElse Not UpdateQuotationLineChantierByDocEntry(NewDevis) Then
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True)
                            Throw New ExceptionAnnulation(strSource & " : Impossible de modifier le devis modèle avec les anciennes valeurs (" & SBOTools.LastErrorString & ")")
                        End If

                        ' If the update produced a different document, the one it replaced is
                        ' closed through its DocNum.
                        If NewDevis <> curContractID Then
                            Rset2.DoQuery("select DocNum from OQUT where DocEntry='" & curContractID & "'")
                            frmDevis.CloseDevis(Rset2.Fields.Item(0).Value.ToString())
                        End If

                        Dim docQU As SAPbobsCOM.Documents = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
                        If docQU.GetByKey(CInt(NewDevis)) Then
                            docQU.Address2 = InfosDevis.Item("Address2")
                            If InfosDevis.ContainsKey("U_MARCHE") Then
                                ' An empty saved U_MARCHE clears the field with SetNullValue
                                ' instead of storing an empty string; when the key is absent the
                                ' field is left as is.
                                If InfosDevis.Item("U_MARCHE") <> "" Then
                                    docQU.UserFields.Fields.Item("U_MARCHE").Value = InfosDevis.Item("U_MARCHE")
                                Else
                                    docQU.UserFields.Fields.Item("U_MARCHE").SetNullValue()
                                End If
                            End If

                            If docQU.Update <> 0 Then
                                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True)
                                Throw New ExceptionAnnulation(strSource & " : Impossible de modifier le devis modèle avec les anciennes valeurs (" & SBOcomp.GetLastErrorDescription & ")")
                            End If
                        End If
                        ' Points the contract row at the DocNum of the resulting quotation, looked
                        ' up through its DocEntry.
                        Rset2.DoQuery("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS=(select DocNum from OQUT where DocEntry='" & NewDevis & "') WHERE Code=" & Rset.Fields.Item("Code").Value.ToString())
                        Rset.MoveNext()
                    End While
                Else
                    ' Re-créer le devis
                    If Not NewContractID Is Nothing Then
                        Rset2.DoQuery("Select U_NUMDEVIS from [@IXVINOR_CONTRATSERVICE] WHERE Code=" & NewContractID)
                        If Not Rset2.EoF Then
                            colAncienDevis.Add(Rset2.Fields.Item(0).Value.ToString(), Nothing, Nothing, Nothing)
                            Rset2.DoQuery("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS='' WHERE Code=" & NewContractID)

                        End If
                    End If
                    Rset2.DoQuery("Select U_NUMDEVIS from [@IXVINOR_CONTRATSERVICE] WHERE Code=" & ContractID)
                    If Not Rset2.EoF Then
                        colAncienDevis.Add(Rset2.Fields.Item(0).Value.ToString(), Nothing, Nothing, Nothing)
                    End If

                    NewDevis = SBOTools.DuplicateClosedQuotations(CInt(AncienDevis), modLocaOne.GetSoucheDevisModele("U_Souche"))
                    If NewDevis = "" Then
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True)
                        Throw New ExceptionAnnulation(strSource & " : Impossible de modifier le devis modèle avec les anciennes valeurs (" & SBOTools.LastErrorString & ")")
                    End If
                    Rset2.DoQuery("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS='" & NewDevis & "' WHERE Code=" & ContractID)
                End If
            End If

            ' Called before the commit, so it runs inside the same transaction as the
            ' restorations.
            MarkAsUndone()

            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True)

            ' Closing the replaced quotations happens after the commit, so it cannot be rolled
            ' back with the data changes.
            For Each Devis As String In colAncienDevis
                frmDevis.CloseDevis(Devis)
            Next

            SBOTools.AddLog(strSource & " : Suppression des PJ", SAPbobsCOM.BoMessageTime.bmt_Medium)
            RemovePJ()
            SBOTools.AddLog(strSource & " : Corrige le prochain numéro de contrat de service", SAPbobsCOM.BoMessageTime.bmt_Medium)
            ' A failure here comes after the commit. The second argument of the exception is True,
            ' unlike the False given for the service-call refusal, and the message says the
            ' transfer has already been cancelled.
            If Not SBOTools.CorrectServiceContractNextKey Then
                SBOTools.SetStatusBarMessage("LocaOne : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Medium)
                Throw New ExceptionAnnulation("Le transfert du contrat a été annulé, mais la correction des appels de service a échouée. Merci de contacter votre support.", True)
            End If

            SBOTools.AddLog(strSource & " : transfert annulé", SAPbobsCOM.BoMessageTime.bmt_Short)
        Else
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True)
            ' Raised when the check at the top finds service calls; nothing was changed, and the
            ' transaction is rolled back before throwing.
            Throw New ExceptionAnnulation(strSource & " : Validation impossible, un appel de service existe sur ce contrat", False)
        End If

    End Sub

    ''' <summary>
    ''' Builds the text shown for this cancellation. A partial transfer adds a second line warning
    ''' that the created contract will be deleted.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim Retour As String

        Retour = "Transfert du contrat de location n°" & ContractID & " qui appartenait à " & Client

        If Not NewContractID Is Nothing Then
            Retour = Retour & vbCrLf & "(Transfert partiel : le contrat créé (n°" & NewContractID & ") va être supprimé)"
        End If

        Return Retour
    End Function

    ''' <summary>
    ''' Loads the equipment card, applies the values saved in InfosFEs for that InsID, and saves it.
    ''' On failure it rolls back the shared transaction and throws, so it only ever returns True.
    ''' The Integer parameter means the caller's string InsID is converted on the call.
    ''' </summary>
    Private Function TransfertCE_majFE(ByVal InsID As Integer) As Boolean
        Dim Retour As Integer
        Dim docFE As SAPbobsCOM.CustomerEquipmentCards = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
        Dim ctrFE As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        SBOTools.AddLog("TransfertCE_majFE(InsID=" & InsID.ToString & ")", SAPbobsCOM.BoMessageTime.bmt_Short)
        docFE.GetByKey(InsID)
        RestoreInfoFE(docFE, InfosFEs(InsID))
        Retour = docFE.Update()
        If Retour <> 0 Then
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True)
            Throw New ExceptionAnnulation("TransfertCE_majFE(InsID=" & InsID.ToString & ") : La mise à jour a échouée : " & SBOTools.LastErrorString)
        Else
            SBOTools.AddLog("TransfertCE_majFE(InsID=" & InsID.ToString & ") : Ok", SAPbobsCOM.BoMessageTime.bmt_Medium)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Writes the base state first and then this class's fields under their own names, which the
    ''' serialization constructor reads back. Any error is replaced by a generic exception, and the
    ''' original exception is not kept.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, _
    ByVal context As System.Runtime.Serialization.StreamingContext)
        Try
            MyBase.GetObjectData(info, context)

            info.AddValue("ContractID", ContractID)
            info.AddValue("NewContractID", NewContractID)
            info.AddValue("Client", Client)
            info.AddValue("AncienDevis", AncienDevis)
            info.AddValue("InfosDevis", InfosDevis)
            info.AddValue("ContratsGarantiesScindés", ContratsGarantiesScindés)

        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    ''' <summary>
    ''' NewContractID is read in its own Try, so a missing entry leaves it Nothing, which the code
    ''' treats as a whole-contract transfer. A failure on any other field is silently swallowed, and
    ''' the fields after it keep their defaults.
    ''' </summary>
    Public Sub New( _
    ByVal info As System.Runtime.Serialization.SerializationInfo, _
    ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)

        Try
            ContractID = info.GetString("ContractID")
            Try
                NewContractID = info.GetString("NewContractID")
            Catch ex As Exception
            End Try
            Client = info.GetString("Client")
            AncienDevis = info.GetString("AncienDevis")
            InfosDevis = DirectCast(info.GetValue("InfosDevis", Type.GetType("System.Collections.Hashtable")), Hashtable)
            ContratsGarantiesScindés = DirectCast(info.GetValue("ContratsGarantiesScindés", Type.GetType("System.Collections.Hashtable")), Hashtable)

        Catch ex As Exception
        End Try
    End Sub
End Class
