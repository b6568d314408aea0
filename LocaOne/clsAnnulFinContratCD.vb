Imports LorriNo
Imports ObsaTix

''' <summary>
''' Undoes a contract end. It restores the equipment cards and the service contract, links the
''' customer's equipment cards back to the contract, removes the attachments, marks the process as
''' undone, and then prepares a return for the delivery note the end wizard created.
''' </summary>
<Serializable()> _
Class clsAnnulFinContratCD
    Inherits clsAnnulation
    Implements System.Runtime.Serialization.ISerializable


#Region "Objets et variables globales"

    '*******************************************************************************************
    'Propriétés de l'annulation
    '*******************************************************************************************

    'ID du contrat Longue durée
    Public ContractID As String
    'Collection des ID des FE appartenant au clients qui doivent être reliés au CS
    Public ColFEs As Collection = New Collection
    'Code du Client
    Public Client As String
    'Date prévue de fin de contrat
    Public DateDeFin As Date
    'String de contexte
    Public AnnStr As String = "Annulation Fin de Contrat"
#End Region

#Region "Serialisation"

    ''' <summary>
    ''' The keys written here must match the ones read in the deserialization constructor. Any
    ''' failure is replaced by a generic exception, so the original cause is lost.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As _
    System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            MyBase.GetObjectData(info, context)
            info.AddValue("ContractID", ContractID)
            info.AddValue("ColFEs", ColFEs)
            info.AddValue("Client", Client)
            info.AddValue("DateDeFin", DateDeFin)
            info.AddValue("AnnStr", AnnStr)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the same keys that GetObjectData writes. A missing key throws and is reported only as
    ''' the generic message.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        Try
            ContractID = info.GetString("ContractID")
            ' ColFEs is already set by its field initializer, which runs after MyBase.New, so
            ' calling GetType here does not hit a null.
            ColFEs = CType(info.GetValue("ColFEs", ColFEs.GetType), Collection)
            Client = info.GetString("Client")
            DateDeFin = info.GetDateTime("DateDeFin")
            AnnStr = info.GetString("AnnStr")
        Catch ex As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub

#End Region

#Region "Méthodes"

    Public Sub New()

        Me.TypeOperation = clsAnnulation.enTypeOperation.FinContratCD
    End Sub

    ''' <summary>
    ''' Must run inside an open transaction. On an update failure it rolls back itself before
    ''' throwing.
    ''' </summary>
    Public Sub RelinkFEs()
        'On ré-associe au CS les FE appartenant encore au client (avec log "Fin de contrat)
        Dim CurObjDC As SAPbobsCOM.ServiceContracts
        Dim CurRSet As SAPbobsCOM.Recordset
        CurObjDC = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        CurRSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        'Chargement du contrat long durée
        CurObjDC.GetByKey(CInt(ContractID))
        'Force le type du CS Long durée car la API refuse la mise à jour s'il n'y a aucun article
        CurObjDC.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber
        'Relinkage des FE
        Dim pInsID As String
        ' Each entry must convert to an Integer through CInt. With an empty collection the
        ' contract is still updated, but no line is added.
        For Each pInsID In ColFEs
            'Select le serial et le code article de la FE
            CurRSet.DoQuery("SELECT ItemCode, InternalSN FROM OINS WHERE InsID=" + CInt(pInsID).ToString)
            ' Reuses the blank current line when it has no item. A new line is only added once
            ' that line is filled, so no empty line is left behind.
            If CurObjDC.Lines.ItemCode <> "" Then CurObjDC.Lines.Add()
            CurObjDC.Lines.ItemCode = CurRSet.Fields.Item("ItemCode").Value
            CurObjDC.Lines.InternalSerialNum = CurRSet.Fields.Item("InternalSN").Value
        Next pInsID
        'Maj du CS
        If CurObjDC.Update <> 0 Then
            '###TRANSACTIONNEL ON###
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            ' The rollback has already been done at this point. The catch in DoAnnulation only
            ' rolls back if a transaction is still open.
            Throw New ExceptionAnnulation(AnnStr + " : La réintégration des FE du contrat " + ContractID.ToString + " a échouée : " + SBOcomp.GetLastErrorDescription, False)
        End If
    End Sub

    ''' <summary>
    ''' Step order: read the dates, run the transactional restore and relink, mark as undone,
    ''' commit, then remove attachments and handle the delivery note. A failure after the commit
    ''' cannot undo the committed changes.
    ''' </summary>
    Public Overrides Sub DoAnnulation()

        Try
            Dim RecordSet As SAPbobsCOM.Recordset
            RecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim pStartDate As Date
            Dim pTermDate As Date

            SBOTools.AddLog(AnnStr + " : Début", 3)

            '*******************************************************************************************
            'RECUPERATION DES INFORMATIONS NECESSAIRES DANS LE CONTRAT LONGUE DUREE
            '*******************************************************************************************
            RecordSet.DoQuery("SELECT StartDate, TermDate FROM OCTR WHERE ContractID=" + CInt(ContractID).ToString)
            ' Read before any change, then passed to AnnulBLfromCS, which matches the delivery
            ' note on these exact start and end dates.
            pStartDate = RecordSet.Fields.Item("StartDate").Value
            pTermDate = RecordSet.Fields.Item("TermDate").Value

            SBOTools.StartTransaction()

            '*******************************************************************************************
            'RESTAURE LES FE EN PROJET ET LE STATUT DU CS QD LONG DUREE
            '*******************************************************************************************
            RestaureFEetCS(AnnStr)

            '*******************************************************************************************
            'RELINK FE DU CLIENT
            '*******************************************************************************************
            RelinkFEs()

            'Marquer le processus terminé comme annulé
            MarkAsUndone()

            '###TRANSACTIONNEL ON###
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

            '###PAS TRANSACTIONNEL###
            '*******************************************************************************************
            'SUPPRESSION DES PJ
            '*******************************************************************************************
            RemovePJ()

            '*******************************************************************************************
            'ANNULATION DU BL + VENTILATION F
            '*******************************************************************************************
            AnnulBLfromCS(CInt(ContractID), pStartDate, pTermDate)

            SBOTools.AddLog(AnnStr + " : Fin", 4)

        Catch ex As Exception

            ' Avoids a second rollback when a called step has already ended the transaction.
            If SBOTools.InTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")

            ' Only the message is kept; the original exception type and stack trace are dropped.
            Throw New ExceptionAnnulation(ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Looks for a delivery note with the same contract ID, period start, period end and standard
    ''' series, and only uses the first matching row. If none is found it only logs and returns.
    ''' </summary>
    Public Sub AnnulBLfromCS(ByVal pContractID As Integer, ByVal pStartDate As Date, ByVal pTermDate As Date)
        'Procedure permettant d'annuler un Bon de Livraison
        Dim RecordSet As SAPbobsCOM.Recordset
        Dim Req As String
        RecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim NumSerie As Integer
        Dim NomSerie As String
        Dim BLForm As SAPbouiCOM.Form
        Dim BLItems As SAPbouiCOM.Items

        SBOTools.AddLog(AnnStr + " : Annulation du BL créé le cas échéant", 4)

        'Selection de la série standard au BL
        RecordSet.DoQuery("SELECT U_SOUCHEP, seriesName FROM [@IXVINOR_LocaOne_Params] LEFT JOIN NNM1 ON NNM1.Series=[@IXVINOR_LocaOne_Params].U_SOUCHEP")
        ' Only the first parameter row is read.
        NumSerie = RecordSet.Fields.Item("U_SOUCHEP").Value
        NomSerie = RecordSet.Fields.Item("seriesName").Value

        'Selection du BL
        Req = "SELECT DocNum, DocStatus FROM ODLN WHERE U_IXVINOR_ContractID=" + pContractID.ToString + " AND U_IXVINOR_DebPer='" + Objets.Date2SQL(pStartDate, False, False) + "' AND U_IXVINOR_FinPer='" + Objets.Date2SQL(pTermDate, False, False) + "' AND Series=" + NumSerie.ToString
        SBOTools.AddLog(Req, 6)
        RecordSet.DoQuery(Req)

        If RecordSet.EoF Then
            SBOTools.AddLog(AnnStr + " : Aucun BL trouvé correspondant", 5)
            Exit Sub
        End If

        'Ouverture du Bon de livraison - Ouverture depuis le CS car l'ouverture Objet Livraison, Retour client lance le même menu et donc la reconnaissance du formulaire devient impossible.
        SBOapp.Menus.Item("2051").Activate()
        SBOapp.Menus.Item("1281").Activate() 'Recherche
        ' Assumes the form opened by the two menu activations above is now the active form.
        BLForm = SBOforms.ActiveForm
        BLItems = BLForm.Items
        Try
            'Recherche de la série
            CType(BLItems.Item("88").Specific, SAPbouiCOM.ComboBox).Select(NomSerie.Trim, SAPbouiCOM.BoSearchKey.psk_ByDescription)
        Catch ex As Exception
            'Erreur pouvant intervenir quand l'utilisateur n'a accès qu'a certaine série de documents

        End Try
        'Recherche du document BL
        CType(BLItems.Item("8").Specific, SAPbouiCOM.EditText).Value = RecordSet.Fields.Item("DocNum").Value
        'Déclenchement de la recherche
        BLItems.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

        'Test de la mise à jour du statut du document BL
        If RecordSet.Fields.Item("DocStatus").Value <> "C" Then
            'Sinon retour client automatique
            CType(BLItems.Item("10000329").Specific, SAPbouiCOM.ComboBox).Select("Retour client", SAPbouiCOM.BoSearchKey.psk_ByDescription)
            ' The return is only set up on the form. The user still has to check it and add it.
            SBOapp.MessageBox("L'assistant de fin de contrat avait généré le BL " + RecordSet.Fields.Item("DocNum").Value.ToString + "." + vbLf + "LocaOne a généré un bon de retour correspondant qu'il vous reste à valider apres l'avoir vérifié.", 1, "Ok", "", "")
        Else
            'Impossible d'annuler la facture depuis le BL car la cloture par facture peut être supprimée sans backup (suppression de la facture source)
            SBOapp.MessageBox("Le BL généré par l'assistant de fin de contrat (" + RecordSet.Fields.Item("DocNum").Value.ToString + ") est cloturé ; vous devrez générer manuellement un avoir pour la ou les facture générées depuis ce BL", 1, "Ok", "", "")
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return "Fin du contrat " & ContractID & " qui apartenait au client " & Client
    End Function

#End Region


End Class
