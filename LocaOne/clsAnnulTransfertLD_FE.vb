' Reverses a transfer of an equipment card between SAP Business One service contracts, using the
' fields saved when the transfer ran. The object round-trips through ISerializable: GetObjectData
' writes each field under a key, and the deserializing constructor reads the same keys back.
' DoAnnulation checks for service calls and opens a transaction. It then unlinks the card's
' contracts, deletes the new contract and hands the others back to Client, restores the card
' through TransfertLD_majFE and relinks it, and for TransfertLD_FE puts the old quote back. Each
' checked failure after the transaction starts rolls it back before throwing ExceptionAnnulation.
Imports System.Runtime.Serialization

''' <summary>
''' Serializable with ISerializable: the keys written in GetObjectData must match those read in the
''' deserializing constructor, or the read stops and leaves fields unset.
''' </summary>
<Serializable()> _
Friend Class clsAnnulTransfertLD_FE
    Inherits clsAnnulation
    Implements ISerializable
    ''' <summary>
    ''' Card id as text; DoAnnulation converts it with CInt, so a non-numeric value throws before
    ''' any transaction starts.
    ''' </summary>
    Public IdFE As String
    ''' <summary>
    ''' Contract the card belonged to before the transfer; converted with CInt to load the old
    ''' contract and to find its quote row.
    ''' </summary>
    Public AncienContractId As String
    ''' <summary>
    ''' Contract created by the transfer, compared against each linked contract id; Nothing skips
    ''' re-adding the card to the old contract and skips closing the new contract's quotes.
    ''' </summary>
    Public NewContractId As String
    ''' <summary>
    ''' Customer code written back onto each linked contract other than the new one.
    ''' </summary>
    Public Client As String
    ''' <summary>
    ''' Quote DocNum the old contract used before the transfer; quotes carrying another number are
    ''' closed during the undo.
    ''' </summary>
    Public AncienDevis As String
    ''' <summary>
    ''' Saved quote header values, read by key: CardCode, ShipToCode, U_IXVINOR_Chantier, Address2
    ''' and U_MARCHE.
    ''' </summary>
    Public InfosDevis As Hashtable

    ''' <summary>
    ''' Defaults to TransfertLD_FE; with TransfertCG_FE, DoAnnulation uses a different log prefix
    ''' and skips the quote steps.
    ''' </summary>
    Public Sub New()
        TypeOperation = enTypeOperation.TransfertLD_FE
    End Sub

    'Sérialisation
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' Base fields are written first, then each field under its own key; any failure is
        ' rethrown as a plain exception with a fixed message.
        Try
            MyBase.GetObjectData(info, context)
            info.AddValue("IdFE", IdFE)
            info.AddValue("AncienContractId", AncienContractId)
            info.AddValue("NewContractId", NewContractId)
            info.AddValue("Client", Client)
            info.AddValue("AncienDevis", AncienDevis)
            info.AddValue("InfosDevis", InfosDevis)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    'Désérialisation
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        ' Fields are read in order inside a Try that swallows errors, so a missing key leaves that
        ' field and every later one as Nothing, with no error raised.
        Try
            IdFE = info.GetString("IdFE")
            AncienContractId = info.GetString("AncienContractId")
            NewContractId = info.GetString("NewContractId")
            Client = info.GetString("Client")
            AncienDevis = info.GetString("AncienDevis")
            InfosDevis = info.GetValue("InfosDevis", System.Type.GetType("System.Collections.Hashtable"))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Every step goes through the SBOcomp object; RecordSetTemp keeps an open result while
    ''' RecordSetTemp2 runs the nested queries and updates.
    ''' </summary>
    Public Overrides Sub DoAnnulation()
        Dim lpStructBackupLinkCustomerEquipmentCard As LorriNo.SBOTools.structBackupLinkCustomerEquipmentCard
        Dim colContractId As New Microsoft.VisualBasic.Collection
        Dim colOldContractsModified As New Microsoft.VisualBasic.Collection
        Dim colOldContractsNotModified As New Microsoft.VisualBasic.Collection

        Dim IC As Integer
        Dim IC2 As Integer
        Dim IC3 As Integer
        Dim DocEntryQuote As String
        Dim DocEntryQuoteToUpdate As String

        Dim InsID As Integer
        Dim RecordSetTemp As SAPbobsCOM.Recordset
        Dim RecordSetTemp2 As SAPbobsCOM.Recordset

        Dim OriginalContract As SAPbobsCOM.ServiceContracts
        Dim NewContract As SAPbobsCOM.ServiceContracts

        Dim DelinkMessage As String

        Dim oQuote As SAPbobsCOM.Documents

        '--------------------------------
        'Initialisation
        DelinkMessage = "TransfertLD_FE_Annulation"
        ' The prefix starts every log line and exception message, which tells the two transfer
        ' kinds apart.
        If Me.TypeOperation = enTypeOperation.TransfertCG_FE Then
            DelinkMessage = "TransfertCG_FE_Annulation"
        End If

        LorriNo.SBOTools.AddLog(DelinkMessage & " : Début", 4)

        RecordSetTemp = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        RecordSetTemp2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        OriginalContract = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        NewContract = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

        '--------------------------------
        'Supression ou modification des contrats créés ou modifié lors du transfert
        InsID = CInt(IdFE)
        'Controle si des appels sont ouverts ou closes
        If checkServicesCallsOnFE(InsID.ToString) = True Then
            'Au moins 1 appel pas loggé
            Throw New ExceptionAnnulation("TransfertLD_FE_Annulation : Validation impossible, un appel de service existe sur cette FE", False)
        End If

        LorriNo.SBOTools.AddLog(DelinkMessage & " : InsID=" & InsID.ToString, 4)

        ' From here on, each checked failure calls EndTransaction with rollback before throwing;
        ' the commit comes only near the end.
        LorriNo.SBOTools.StartTransaction()

        ' IC2 keeps the old contract id as an Integer for the quote row query at the end.
        IC2 = CInt(AncienContractId)
        'récupération de la liste des contrats ayant existés
        RecordSetTemp.DoQuery("SELECT ContractID FROM CTR1 WHERE InsID=" & InsID.ToString)
        ' All contract ids linked to the card are collected before any unlinking, so the loop
        ' works on the links as they stood at the start.
        While (RecordSetTemp.EoF = False)
            colContractId.Add(RecordSetTemp.Fields.Item("ContractID").Value)
            RecordSetTemp.MoveNext()
        End While

        For Each IC In colContractId
            LorriNo.SBOTools.AddLog(DelinkMessage & " : InsID=" & InsID.ToString & ", ContractID=" & IC.ToString, 5)

            ' The contract created by the transfer is unlinked, deleted and dropped from the link
            ' backup; every other contract is unlinked, handed back to Client and queued for
            ' relinking.
            If IC = NewContractId Then
                'Annulation de création d'un contrat
                LorriNo.SBOTools.AddLog(DelinkMessage & " : Annulation du contrat de location n°" & IC.ToString, 5)
                If LorriNo.SBOTools.UnLinkServiceContract(IC) = True Then
                    SupprimeCS(IC)
                    ' Backup entries are keyed by contract id as text, hence Remove with
                    ' IC.ToString.
                    If LorriNo.SBOTools.colBackupLinkServiceContract.Contains(IC) Then
                        LorriNo.SBOTools.colBackupLinkServiceContract.Remove(IC.ToString)
                    End If
                Else
                    LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3)
                    Throw New ExceptionAnnulation(DelinkMessage & " : Impossible de supprimer le contrat créer lors du transfert. Annulation impossible. " & SBOcomp.GetLastErrorDescription, False)
                End If
            Else
                'Modification d'un contrat
                LorriNo.SBOTools.AddLog(DelinkMessage & " : Modification du contrat n°" & IC.ToString, 5)
                If LorriNo.SBOTools.UnLinkServiceContract(IC) = False Then
                    LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3)
                    Throw New ExceptionAnnulation(DelinkMessage & " : Erreur lors du délinkage du contrat " & IC.ToString & " : " & LorriNo.SBOTools.LastErrorString, False)
                End If
                ' OriginalContract serves as a scratch object here; it is reloaded from the old
                ' contract id further down.
                If OriginalContract.GetByKey(IC) Then
                    OriginalContract.CustomerCode = Me.Client
                    LorriNo.SBOTools.AddLog(DelinkMessage & " : InsID=" & InsID.ToString & ", ContractID=" & IC.ToString & " : Mise à jour du client du contrat (nouveau client=" & OriginalContract.CustomerCode & ")", 5)
                    If OriginalContract.Update() <> 0 Then
                        LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3)
                        Throw New ExceptionAnnulation(DelinkMessage & " : Erreur lors de la modification du contrat " & IC & " : " & SBOcomp.GetLastErrorDescription, False)
                    End If
                    LorriNo.SBOTools.AddLog(DelinkMessage & " : InsID=" & InsID.ToString & ", ContractID=" & IC.ToString & " : Mise à jour réussie.", 5)
                Else
                    LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3)
                    Throw New ExceptionAnnulation(DelinkMessage & " : Erreur lors de la modification du contrat : contrat " & IC.ToString & " inaccessible.", False)
                End If
                ' Only contracts that were unlinked and updated without error reach this list.
                colOldContractsNotModified.Add(IC)
            End If

        Next IC

        ' Restores the card's saved fields before relinking; it either returns True or rolls back
        ' and throws, so its result is not checked.
        TransfertLD_majFE(InsID)

        LorriNo.SBOTools.AddLog(DelinkMessage & " : Relinkage de la FE", 5)

        ' This OINS row stays in RecordSetTemp until its ItemCode and InternalSN are copied onto
        ' the old contract, so RecordSetTemp must not be reused before then.
        RecordSetTemp.DoQuery("SELECT ItemCode, InternalSN FROM OINS WHERE InsID=" & InsID.ToString)

        If RecordSetTemp.EoF = False Then
            'FE a relinker
            For Each IC In colOldContractsNotModified
                LorriNo.SBOTools.AddLog(DelinkMessage & " : Relinkage auto du contrat " & IC.ToString, 5)
                If LorriNo.SBOTools.ReLinkServiceContract(IC.ToString) = False Then
                    LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3)
                    Throw New ExceptionAnnulation(DelinkMessage & " : Le relinkage automatique du contrat " & IC.ToString & " a échoué : " & SBOcomp.GetLastErrorDescription(), False)
                End If
            Next IC

            'Dans le cas où l'ancien contrat existait toujours, la FE peut être lié à celui ci
            If NewContractId IsNot Nothing Then
                LorriNo.SBOTools.AddLog(DelinkMessage & " : Ajout de la FE transférée au contrat " & AncienContractId.ToString, 5)
                ' The old contract's alert text and date are cleared through RecordSetTemp2 before
                ' the card is written as a new contract line.
                If OriginalContract.GetByKey(CInt(AncienContractId)) = True Then

                    'Réinitialisation de la date l'alerte pour CG
                    RecordSetTemp2.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_AlerteTxt='' , U_AlerteDate='' where Code='" & AncienContractId.ToString.Replace("'", "''") & "'")

                    ' A non-empty ItemCode means the current line is in use, so a line is added; a
                    ' contract with only a blank first line has that line filled instead.
                    If OriginalContract.Lines.ItemCode <> "" Then
                        OriginalContract.Lines.Add()
                    End If
                    OriginalContract.Lines.ItemCode = RecordSetTemp.Fields.Item("ItemCode").Value
                    OriginalContract.Lines.InternalSerialNum = RecordSetTemp.Fields.Item("InternalSN").Value
                    If OriginalContract.Update() <> 0 Then
                        LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3)
                        Throw New ExceptionAnnulation(DelinkMessage & " : L'ajout de la FE transférée à l'ancien contrat (" & IC.ToString & ") a échoué : " & SBOcomp.GetLastErrorDescription(), False)
                    End If
                Else
                    LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3)
                    Throw New ExceptionAnnulation(DelinkMessage & " : Impossible d'accéder au contrat" & IC.ToString, False)
                End If
            End If

        Else
            ' No OINS row for InsID means the card cannot be relinked, so the whole undo is rolled
            ' back.
            LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3)
            Throw New ExceptionAnnulation(DelinkMessage & " : Erreur lors de la modification de la FE " & InsID.ToString & " : FE inaccessible.", False)
        End If

        LorriNo.SBOTools.AddLog(DelinkMessage & " : Nettoyage de colBackupLinkCustomerEquipmentCard", 5)
        'Suppression Backup(Ordre décroissant pour la suppression avec Remove)
        For IC3 = LorriNo.SBOTools.colBackupLinkCustomerEquipmentCard.Count To 1 Step -1
            lpStructBackupLinkCustomerEquipmentCard = LorriNo.SBOTools.colBackupLinkCustomerEquipmentCard.Item(IC3)
            If lpStructBackupLinkCustomerEquipmentCard.InsID = InsID Then
                LorriNo.SBOTools.colBackupLinkCustomerEquipmentCard.Remove(IC3)
                Exit For
            End If
        Next IC3


        ' Quote restoration applies to TransfertLD_FE only.
        If Me.TypeOperation = enTypeOperation.TransfertLD_FE Then
            'Cloture anciens devis et nouveau
            If NewContractId IsNot Nothing Then
                'Dans le cas où l'ancien contrat existait toujours, la FE n'était pas encore lié au contrat, donc pas de nouveau devis créer
                RecordSetTemp.DoQuery("SELECT Code, U_NUMDEVIS FROM [@IXVINOR_CONTRATSERVICE] WHERE Code=" + NewContractId.ToString + " and U_NUMDEVIS<>'" + AncienDevis.ToString.Replace("'", "''") + "'")
                ' Each quote number on the new contract's row that differs from AncienDevis is
                ' closed.
                While (RecordSetTemp.EoF = False)
                    LorriNo.SBOTools.AddLog(DelinkMessage & " : Nouveau devis créer : Clôture du devis modèle (UI)", 4)
                    frmDevis.CloseDevis(RecordSetTemp.Fields.Item("U_NUMDEVIS").Value)
                    RecordSetTemp.MoveNext()
                End While
            End If

            'mise à jour de l'ancien devis avec les valeurs d'avant le transfert
            RecordSetTemp.DoQuery("SELECT Code, U_NUMDEVIS FROM [@IXVINOR_CONTRATSERVICE] WHERE Code=" + IC2.ToString())
            ' For the old contract's row, its current quote is closed if it is not AncienDevis.
            ' AncienDevis is then looked up in OQUT: a closed quote ('C') is duplicated, an open
            ' one is reused, and if none is found DocEntryQuote stays empty.
            While (RecordSetTemp.EoF = False)
                If AncienDevis <> RecordSetTemp.Fields.Item("U_NUMDEVIS").Value.ToString() Then
                    LorriNo.SBOTools.AddLog(DelinkMessage & " : Nouveau devis créer : Clôture du devis modèle (UI)", 4)
                    frmDevis.CloseDevis(RecordSetTemp.Fields.Item("U_NUMDEVIS").Value.ToString())
                End If
                DocEntryQuote = ""
                RecordSetTemp2.DoQuery("Select DocEntry, DocStatus from OQUT where DocNum='" & AncienDevis.Replace("'", "''") + "'")
                If RecordSetTemp2.EoF = False Then
                    ' Field 1 is DocStatus and field 0 is DocEntry, following the column order of
                    ' the select.
                    If RecordSetTemp2.Fields.Item(1).Value.ToString() = "C" Then
                        LorriNo.SBOTools.AddLog(DelinkMessage & " : Ancien devis dupliqué car Cloturé", 4)
                        DocEntryQuote = LorriNo.SBOTools.DuplicateClosedQuotations(RecordSetTemp2.Fields.Item(0).Value.ToString(), GetSoucheDevisModele("U_Souche"), True)
                        ' An empty DocEntry means the duplication failed.
                        If DocEntryQuote = "" Then
                            LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3)
                            Throw New ExceptionAnnulation(DelinkMessage & " : Impossible de modifier le devis modèle avec les anciennes valeurs (" & LorriNo.SBOTools.LastErrorString & ")", False)
                        End If
                    Else
                        LorriNo.SBOTools.AddLog(DelinkMessage & " : Ancien devis conservé", 4)
                        DocEntryQuote = RecordSetTemp2.Fields.Item(0).Value.ToString()
                    End If
                End If
                LorriNo.SBOTools.AddLog(DelinkMessage & " : modification du devis", 4)

                ' InfosDevis must hold CardCode, ShipToCode and U_IXVINOR_Chantier. A missing key
                ' returns Nothing from the Hashtable, and ToString then throws.
                DocEntryQuoteToUpdate = LorriNo.SBOTools.QuotationSuperUpdate(DocEntryQuote, InfosDevis("CardCode").ToString(), True, True, InfosDevis("ShipToCode").ToString(), "U_IXVINOR_Chantier", InfosDevis("U_IXVINOR_Chantier").ToString(), GetSoucheDevisModele("U_Souche"), True, False)

                ' QuotationSuperUpdate yields the DocEntry of the resulting quote, and an empty
                ' result counts as failure; OrElse keeps CInt from ever seeing the empty string.
                If DocEntryQuoteToUpdate = "" OrElse UpdateQuotationLineChantierByDocEntry(CInt(DocEntryQuoteToUpdate)) = False Then
                    LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3)
                    Throw New ExceptionAnnulation(DelinkMessage & " : Impossible de modifier le devis modèle avec les anciennes valeurs (" & LorriNo.SBOTools.LastErrorString & ")", False)
                Else

                    ' When a different quote comes back, the one it came from is closed by its
                    ' DocNum; for example, DocEntryQuote 120 and result 131 close quote 120 and
                    ' keep 131.
                    If DocEntryQuoteToUpdate <> DocEntryQuote Then
                        RecordSetTemp2.DoQuery("select DocNum from OQUT where DocEntry='" & DocEntryQuote & "'")
                        frmDevis.CloseDevis(RecordSetTemp2.Fields.Item(0).Value.ToString)
                    End If

                    ' Address2 and U_MARCHE are not passed to QuotationSuperUpdate, so they are
                    ' set on the resulting quote separately.
                    oQuote = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
                    If oQuote.GetByKey(CInt(DocEntryQuoteToUpdate)) Then
                        oQuote.Address2 = InfosDevis("Address2")

                        'Champs utilisateur
                        If InfosDevis("U_MARCHE") <> "" Then
                            oQuote.UserFields.Fields.Item("U_MARCHE").Value = InfosDevis("U_MARCHE")
                        Else
                            ' An empty saved value clears the field to null rather than storing an
                            ' empty string.
                            oQuote.UserFields.Fields.Item("U_MARCHE").SetNullValue()
                        End If

                        If oQuote.Update() <> 0 Then
                            LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3)
                            Throw New ExceptionAnnulation(DelinkMessage & " : Impossible de modifier le devis modèle avec les anciennes valeurs (" & SBOcomp.GetLastErrorDescription & ")", False)
                        End If
                    End If

                    ' Points the old contract's row at the DocNum of the quote that now holds the
                    ' restored values.
                    RecordSetTemp2.DoQuery("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS=(select DocNum from OQUT where DocEntry='" & DocEntryQuoteToUpdate & "') WHERE Code=" + RecordSetTemp.Fields.Item("Code").Value.ToString())
                End If
                RecordSetTemp.MoveNext()
            End While
        End If

        Me.MarkAsUndone()

        ' Everything after the commit runs outside the transaction, so a failure there cannot undo
        ' the cancellation; the last error therefore says the transfer was already cancelled and
        ' sets the message box flag.
        LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3)

        LorriNo.SBOTools.AddLog(DelinkMessage & " : Suppression des PJ", 5)
        Me.RemovePJ()

        LorriNo.SBOTools.AddLog(DelinkMessage & " : Corrige le prochain numéro de contrat de service", 5)
        ' The next service contract key is corrected after the commit; on failure the last error
        ' is also shown in the status bar.
        If LorriNo.SBOTools.CorrectServiceContractNextKey() = False Then
            LorriNo.SBOTools.SetStatusBarMessage("LocaOne : " & LorriNo.SBOTools.LastErrorString, 5, True)
            Throw New ExceptionAnnulation("Le transfert du contrat a été annulé, mais la correction des appels de service a échouée. Merci de contacter votre support.", True)
        End If

        LorriNo.SBOTools.AddLog(DelinkMessage & " : transfert annulé", 4)

    End Sub

    ''' <summary>
    ''' Summary for display; the deletion warning appears only when NewContractId is set and differs
    ''' from AncienContractId as text, for example 57 against 42.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim TextMsg As String

        TextMsg = "Transfert de la FE n°" & IdFE & " qui appratenais à " & Client

        If (NewContractId IsNot Nothing) AndAlso (AncienContractId <> NewContractId) Then
            TextMsg &= vbCrLf & "Attention : le contrat de service n°" & NewContractId & " sera supprimé, et la FE réintégré au contrat initial (n°" & AncienContractId & ") lors de l'annulation"
        End If

        ToString = TextMsg

    End Function

    ''' <summary>
    ''' Loads the card by InsID, overlays the values stored in InfosFEs for that id through
    ''' RestoreInfoFE, and saves it. A failed Update rolls back the caller's transaction before
    ''' throwing, so the method either returns True or does not return at all.
    ''' </summary>
    Private Function TransfertLD_majFE(ByVal InsID As Integer) As Boolean
        Dim CustomerEquipmentCard As SAPbobsCOM.CustomerEquipmentCards
        Dim RetCode As Integer
        Dim RecordSetTemp As SAPbobsCOM.Recordset

        'Récupération des informations de To stockées ds les tables de backup
        CustomerEquipmentCard = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
        RecordSetTemp = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        LorriNo.SBOTools.AddLog("TransfertLD_majFE(InsID=" & InsID.ToString & ")", 4)
        'récupération de l'instance de To à modifier
        CustomerEquipmentCard.GetByKey(InsID)
        'comparaison avec la backup et rempli les champs de l'objet avec les valeur modifié
        RestoreInfoFE(CustomerEquipmentCard, InfosFEs.Item(InsID))

        'mise à jour de la To
        RetCode = CustomerEquipmentCard.Update()
        If RetCode <> 0 Then
            LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3)
            Throw New ExceptionAnnulation("TransfertLD_majFE(InsID=" & InsID.ToString & ") : La mise à jour a échouée : " & LorriNo.SBOTools.LastErrorString, False)
        End If
        LorriNo.SBOTools.AddLog("TransfertLD_majFE(InsID=" & InsID.ToString & ") : Ok", 5)
        TransfertLD_majFE = True

    End Function

End Class 'clsAnnulTransfertLD_FE
