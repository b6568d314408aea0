Imports LorriNo

''' <summary>
''' Undoes a contract freeze. It reassigns the long-term contract, its equipment cards and every
''' other contract sharing those cards to Client, inside one transaction. It then removes
''' attachments and corrects the next service contract key outside that transaction.
''' </summary>
<Serializable()> _
Class GelLD
    Inherits clsAnnulation
    Implements System.Runtime.Serialization.ISerializable


#Region "Objets et variables globales"

    '*******************************************************************************************
    'Propriétés de l'annulation
    '*******************************************************************************************

    'ID du contrat Longue durée
    Public ContractID As String
    'Code du Client
    Public Client As String
#End Region

#Region "Serialisation"

    ''' <summary>
    ''' The keys written here must match the ones read in the deserialization constructor.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As _
    System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            MyBase.GetObjectData(info, context)
            info.AddValue("ContractID", ContractID)
            info.AddValue("Client", Client)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        Try
            ContractID = info.GetString("ContractID")
            Client = info.GetString("Client")
        Catch ex As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub

#End Region

#Region "Méthodes"

    Sub New()
        TypeOperation = enTypeOperation.Gel
    End Sub

    ''' <summary>
    ''' There is no outer Try here. Every failing step inside the transaction rolls back itself
    ''' before throwing, so any new step added there must do the same.
    ''' </summary>
    Public Overrides Sub DoAnnulation()

        Dim ErrCode As Integer
        Dim ErrMsg As String = ""

        Dim LstFIDLD As Collection = New Collection
        Dim LstFIDAssigned As Collection = New Collection
        Dim LstCSRepercute As Collection = New Collection

        SBOTools.AddLog("Gel_Annulation : Début", 3)

        Dim RecordSet As SAPbobsCOM.Recordset
        Dim RecordSet2 As SAPbobsCOM.Recordset
        Dim FELD As SAPbobsCOM.CustomerEquipmentCards
        Dim ContratLD As SAPbobsCOM.ServiceContracts
        RecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        RecordSet2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        FELD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
        ContratLD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

        'Transfert des variables
        Dim strContractID As String = ContractID
        Dim FIDLD As Integer

        'Vérification de la validité du contrat de gel
        If checkServicesCallsOnCS(strContractID.ToString) Then
            ' Runs before any change or transaction, so nothing needs to be rolled back here.
            Throw New ExceptionAnnulation("Validation impossible, un appel de service existe sur ce contrat", True)
        End If

        '*******************************************************************************************
        ' RECUPERATION DES ID DES FE A RELINKER (FE DU CLIENT)
        '*******************************************************************************************
        RecordSet.DoQuery("SELECT insID FROM CTR1 WHERE ContractID=" + CInt(strContractID).ToString)
        'L'objectif est de récupérer l'id de toutes les FEs du Contrat Longue Durée 
        'Pour traiter les FEs seules la collection FIDLD est créée. 
        While Not RecordSet.EoF
            LstFIDLD.Add(RecordSet.Fields.Item("insID").Value)
            RecordSet.MoveNext()
        End While

        '*******************************************************************************************
        ' RECUPERATION ID DE CS LD A MODIFIER
        '*******************************************************************************************
        RecordSet.DoQuery("SELECT ContractID FROM CTR1 WHERE insID IN (SELECT insID FROM CTR1 WHERE ContractID=" + CInt(strContractID).ToString + ")")
        'Meme idée : 
        'pour traiter la recurrence, l'objectif est de récupérer l'id de tous les CS concernant une FE du contrat LD avec une collection FIDRep
        While Not RecordSet.EoF
            ' The subquery also matches the frozen contract itself. That contract is therefore in
            ' this list too, once for each matching line, and gets updated again in the "other
            ' contracts" loop.
            LstCSRepercute.Add(RecordSet.Fields.Item("ContractID").Value)
            RecordSet.MoveNext()
        End While

        'Il faut sauvegarder les affectations car si ce calcul devait etre fait a l'inverse 
        'Il faudrait suppriimer une à une les lignes de la collection
        'ce qui changerait l'ordre de celle-ci et donc l'ordre des actions suivantes


        '*******************************************************************************************
        ' DELINKAGE DES FE
        '*******************************************************************************************
        SBOTools.StartTransaction()

        SBOTools.AddLog("Gel_Annulation : Délinkage des FE", 4)
        ' Every card is unlinked before any customer change. On the first failure the rollback
        ' also reverts the unlinks already done.
        For Each FIDLD In LstFIDLD
            If Not SBOTools.UnLinkCustomerEquipmentCard(FIDLD) Then
                ' ECHEC : Annulation du délinkage
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation("Gel_Annulation : Erreur lors du UnLink de la FE " + FIDLD.ToString + " : " + SBOTools.LastErrorString, False)
            End If
            LstFIDAssigned.Add(FIDLD)
        Next FIDLD

        '*******************************************************************************************
        ' Traitement DES CS
        '*******************************************************************************************
        SBOTools.AddLog("Gel_Validation : Traitement des CS (Maj du status Actif et affectation à l'ancien client)", 4)
        ' The contract must exist. Otherwise all unlinks are rolled back.
        If Not ContratLD.GetByKey(CInt(strContractID)) Then
            '###TRANSACTIONNEL ON###
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            Throw New ExceptionAnnulation("Gel_Annulation : Impossible d'accéder au contrat de service numéro " + strContractID.ToString, False)
        End If

        'Maj des status à Actif et réaffectation au client
        ContratLD.Status = SAPbobsCOM.BoSvcContractStatus.scs_Approved
        ContratLD.CustomerCode = Client
        ErrCode = ContratLD.Update()
        If ErrCode <> 0 Then
            SBOcomp.GetLastError(ErrCode, ErrMsg)
            '###TRANSACTIONNEL ON###
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            Throw New ExceptionAnnulation("Gel_Annulation : Impossible d'annuler le gel du contrat de service de location ! Err#" + ErrCode.ToString + ":" + ErrMsg, False)
        End If
        SBOTools.AddLog("Gel_Annulation : Traitement des CS (Maj du status Actif et affectation a l'ancien client) : Réussi", 5)

        '*******************************************************************************************
        ' Traitement DES FE
        '*******************************************************************************************
        SBOTools.AddLog("Gel_Annulation : Traitement des FE (affectation a l'ancien client)", 4)
        'Modification "agence" vide + affectation du nouveau client
        For Each FIDLD In LstFIDLD
            FELD.GetByKey(FIDLD)

            'Affectation du client a la Fe
            FELD.CustomerCode = Client

            'Clear de l'agence intervenante
            CType(FELD.UserFields.Fields.Item("U_IXVINOR_AgenceInt"), SAPbobsCOM.Field).Value = ""

            ' A failure on any card rolls back everything, including the contract update above.
            ErrCode = FELD.Update()
            If ErrCode <> 0 Then
                SBOcomp.GetLastError(ErrCode, ErrMsg)
                '###TRANSACTIONNEL ON###
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation("Gel_Annulation : Impossible de réaffecter un équipement à l'ancien client ! Err#" + ErrCode.ToString + ":" + ErrMsg, False)
            End If
            SBOTools.AddLog("Gel_Annulation : Traitement de la FE " + FIDLD.ToString + " : Reaffectation à l'ancien client réussie", 5)
        Next FIDLD

        '*******************************************************************************************
        ' Traitement DES AUTRES CS
        '*******************************************************************************************
        Dim CurCSID As Integer
        SBOTools.AddLog("Gel_Annulation : Traitement des Autres CS (affectation à l'ancien client)", 4)
        'Traitement pour changer le client des autres CS
        For Each CurCSID In LstCSRepercute
            ' Contracts that cannot be loaded are skipped without any error. Their status is left
            ' as it is; only the customer changes.
            If ContratLD.GetByKey(CurCSID) Then
                ContratLD.CustomerCode = Client
                'Pour l'instant on ne change pas le status
                ContratLD.Update()
                ' Success is judged from the last DI error code, not from the return value of
                ' Update.
                If SBOcomp.GetLastErrorCode() <> 0 Then
                    '###TRANSACTIONNEL ON###
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation("Gel_Annulation : Impossible de modifier le contrat " + CurCSID.ToString + " : " + SBOcomp.GetLastErrorDescription, False)
                End If
            End If
        Next CurCSID

        'Tout est bon on relink les FE
        SBOTools.AddLog("Gel_Annulation : Relinkage des FE", 4)
        ' Relinking only happens after every customer change has succeeded, so the cards are
        ' linked back to contracts that now belong to Client.
        For Each FIDLD In LstFIDLD
            If Not SBOTools.ReLinkCustomerEquipmentCard(FIDLD) Then
                ' ECHEC : Annulation du relinkage
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation("Gel_Annulation : Echec lors du relinkage de la FE " + FIDLD.ToString + " : " + SBOTools.LastErrorString, False)
            End If
        Next FIDLD

        '*******************************************************************************************
        ' MARQUE LE PROCESSUS COMME ANNULE
        '*******************************************************************************************
        MarkAsUndone()

        ' MarkAsUndone ran before this commit, so it is part of the same transaction. In the
        ' contract end undo it runs after the commit.
        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

        '*******************************************************************************************
        ' SUPPRESSION DES PIECES JOINTES
        '*******************************************************************************************
        'Suppression déplacée en dehors de la transaction
        SBOTools.AddLog("Gel_Validation : Suppression des PJ", 5)
        ' Runs after the commit. A failure here propagates, but the committed changes stay.
        RemovePJ()

        '*******************************************************************************************
        ' CORRECTION DE LA NUMEROTATION DES APPELS DE SERVICE
        '*******************************************************************************************
        'Ajout de la correction des appels de service : car c'était précédemment un traitement manuel
        SBOTools.AddLog("Gel_Validation : Corrige le prochain numéro de contrat de service", 5)
        ' Runs after the commit. On failure the freeze stays undone and the exception reports only
        ' the failed key correction.
        If Not SBOTools.CorrectServiceContractNextKey() Then
            SBOTools.SetStatusBarMessage("LocaOne : " + SBOTools.LastErrorString, 5, True)
            Throw New ExceptionAnnulation("Le gel du contrat a été annulé, mais la correction des appels de service a échouée. Merci de contacter votre support.", True)
        End If

        SBOTools.AddLog("Gel_Annulation : Gel annulé", 4)
    End Sub

    Public Overrides Function ToString() As String
        Return "Gel du contrat longue durée n°" & ContractID & " appartenant au client n°" & Client
    End Function

#End Region


End Class
