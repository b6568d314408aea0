' Undoes a Degel operation on a contract. The contract is put back on hold under the internal
' customer read from the LocaOne parameters table, with its saved end date. Its equipment cards,
' the other contracts sharing those cards and its quotation are restored from values captured
' earlier. Callers set ContractID, AncienDevis and InfosDevis, fill InfosCSs and InfosFEs through
' setinfosCS and setinfosFE, then call DoAnnulation. Database changes run inside one transaction
' in a fixed order: unlink cards, update the contract, update cards, update sharing contracts,
' relink cards, restore the quotation, commit.
Imports LorriNo

<Serializable()> _
Friend Class clsAnnulDegelLD : Inherits clsAnnulation : Implements System.Runtime.Serialization.ISerializable
    ''' <summary>
    ''' Must hold an integer in text form, because DoAnnulation passes it through CInt to build its
    ''' queries.
    ''' </summary>
    Public ContractID As String
    ''' <summary>
    ''' Quotation number held in U_NUMDEVIS before the operation. It is compared with the current
    ''' value and always written back.
    ''' </summary>
    Public AncienDevis As String
    ''' <summary>
    ''' Saved quotation header values keyed by field name: DocDate, CardCode, Address2,
    ''' U_IXVINOR_Chantier and, optionally, U_MARCHE.
    ''' </summary>
    Public InfosDevis As Hashtable

#Region "Constructeurs"
    Public Sub New()
        MyBase.New()
        ' Tags the operation type so the inherited annulation logic can tell this operation apart.
        Me.TypeOperation = enTypeOperation.Degel
    End Sub

    ''' <summary>
    ''' Writes the base data first, then the three fields under the names the deserialization
    ''' constructor reads. Any failure is replaced by a generic exception.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            MyBase.GetObjectData(info, context)
            info.AddValue("ContractID", Me.ContractID)
            info.AddValue("AncienDevis", Me.AncienDevis)
            info.AddValue("InfosDevis", Me.InfosDevis)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the base data before its own three entries, mirroring the write order. A missing entry
    ''' throws the generic exception.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        Try
            Me.ContractID = info.GetString("ContractID")
            Me.AncienDevis = info.GetString("AncienDevis")
            Me.InfosDevis = info.GetValue("InfosDevis", System.Type.GetType("System.Collections.Hashtable"))
        Catch ex As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Replaces the inherited table. It must be set before DoAnnulation and must contain a DateFin
    ''' entry.
    ''' </summary>
    Public Sub setinfosCS(ByVal colCS As Hashtable)
        Me.InfosCSs = colCS
    End Sub
    ''' <summary>
    ''' The table is looked up by the card ID's text form and its values are read as InfosFE.
    ''' </summary>
    Public Sub setinfosFE(ByVal colFE As Hashtable)
        Me.InfosFEs = colFE
    End Sub
    ''' <summary>
    ''' Each failure inside the transaction rolls it back and throws ExceptionAnnulation with False.
    ''' Only the key-correction failure, which happens after the commit, throws with True.
    ''' </summary>
    Public Overrides Sub DoAnnulation()

        Dim CardCode As String
        Dim log As String = ""
        Dim colCards As New Collection
        Dim colContrats As New Collection
        Dim colUnLinked As New Collection
        Dim CtrID As Integer
        Dim FEID As Integer

        Dim errCode As Integer
        Dim errMsg As String = ""
        Dim ret As Integer


        Dim sCS As SAPbobsCOM.ServiceContracts
        Dim sFE As SAPbobsCOM.CustomerEquipmentCards
        Dim line As Integer
        Dim rs As SAPbobsCOM.Recordset
        Dim rs2 As SAPbobsCOM.Recordset

        Dim infos As InfosFE


        SBOTools.AddLog("DegelContrat_Annulation : Début", SBOTools.eMsgType.Information)

        Dim sCSID As String
        ' Positions the parameters table on its row with key 1, from which U_ClientInt is then
        ' read.
        SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").GetByKey(1)

        cardCode = Trim(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_ClientInt").Value.ToString)

        ' A blank internal customer stops the operation before any business object is created or
        ' any transaction is started.
        If cardCode.Trim = "" Then
            Throw New ExceptionAnnulation("DegelContrat_Annulation : Gel du contrat impossible : Vous n'avez pas défini de client interne ! (paramétrage)", False)
        End If
        rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        sFE = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
        sCS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        ' The Try starts only after all four COM objects exist, so the Finally block releases them
        ' on every exit path, including every throw below.
        Try
        sCSID = Me.ContractID

        ' chargement de la liste des FE
        If checkServicesCallsOnCS(sCSID.ToString) Then
            Throw New ExceptionAnnulation("DegelContrat_Annulation : Validation impossible, un appel de service existe sur ce contrat", False)
        End If

        ' ContractID "125", for example, gives WHERE ContractID=125. A non-numeric ContractID
        ' throws here, before any change is made.
        rs.DoQuery("SELECT insID FROM CTR1 WHERE ContractID=" & CInt(sCSID))
        While rs.EoF = False
            colCards.Add(rs.Fields.Item("insID").Value)
            rs.MoveNext()
        End While
        ' The query returns one row per CTR1 line, so a contract, including this one, appears once
        ' for each card it shares. For example, if card 7 is on contracts 125 and 130, both IDs
        ' are collected.
        rs.DoQuery("SELECT ContractID FROM CTR1 WHERE insID IN (SELECT insID FROM CTR1 WHERE ContractID=" & CInt(sCSID) & ")")
        While rs.EoF = False
            colContrats.Add(rs.Fields.Item("ContractID").Value)
            rs.MoveNext()
        End While

        ' Délinkage des FE
        SBOTools.AddLog("DegelContrat_Annulation : Délinkage des FE", SBOTools.eMsgType.RecordInfo)
        '==================================
        SBOTools.StartTransaction()
        For Each FEID In colCards
            'unlink
            If SBOTools.UnLinkCustomerEquipmentCard(FEID) Then
                colUnLinked.Add(FEID)


            Else
                ' The first failed unlink ends the transaction with a rollback and stops the whole
                ' undo.
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, SBOTools.eMsgType.Information, False, "Opération annulée")
                Throw New ExceptionAnnulation("DegelContrat_Annulation : Erreur lors du UnLink de la FE " & FEID.ToString & " : " & SBOTools.LastErrorString, False)
            End If
        Next
        'Mise à jour du status du contrat à différé
        SBOTools.AddLog("DegelContrat_Annulation : Mise à jour du status du contrat à différé", SBOTools.eMsgType.RecordInfo)
        If Not sCS.GetByKey(sCSID) Then
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, SBOTools.eMsgType.Information, False, "Opération annulée")
            Throw New ExceptionAnnulation("DegelContrat_Annulation : Impossible d'accéder au contrat de service numéro " & sCSID.ToString, False)
        End If

        ' The contract moves to on hold under the internal customer, and both the FINCTR field and
        ' the end date take the saved DateFin.
        sCS.Status = SAPbobsCOM.BoSvcContractStatus.scs_OnHold
        sCS.CustomerCode = cardCode
        'ajout du champ FINCTR
        sCS.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = InfosCSs.Item("DateFin")
        sCS.EndDate = CDate(InfosCSs.Item("DateFin"))
        ' mise à jour des dates de resiliation des lignes
        For line = 0 To sCS.Lines.Count - 1
            sCS.Lines.SetCurrentLine(line)
            ' Copies the header end date to every line, so all lines end on the restored DateFin.
            sCS.Lines.EndDate = sCS.EndDate
        Next
        ret = sCS.Update()
        If ret <> 0 Then
            SBOcomp.GetLastError(errCode, errMsg)
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, SBOTools.eMsgType.Information, False, "Opération annulée")
            Throw New ExceptionAnnulation("DegelContrat_Annulation : Impossible d'annuler le dégel du contrat de service de location ! Err#" & errCode.ToString & ":" & errMsg, False)
        End If
        SBOTools.AddLog("DegelContrat_Annulation : Mise à jour du contrat effectuée", SBOTools.eMsgType.SuccessInfo)
        'affectation des FE au client interne
        SBOTools.AddLog("DegelContrat_Annulation : Affectation des FE au Client interne", SBOTools.eMsgType.RecordInfo)

        For Each FEID In colCards
            ' Each card returns to the internal customer. Its saved address, agency, site history
            ' and Marche values are reapplied when InfosFEs holds an entry for it.
            sFE.GetByKey(FEID)
            sFE.CustomerCode = cardCode
            infos = InfosFEs.Item(FEID.ToString)
            ' With no saved entry, only the customer code changes on the card.
            If Not infos Is Nothing Then
                sFE.InstallLocation = infos.InstallLocation
                sFE.Street = infos.Street
                sFE.Block = infos.Block
                sFE.County = infos.County
                sFE.City = infos.City
                sFE.ZipCode = infos.ZipCode
                sFE.UserFields.Fields.Item("U_IXVINOR_Agence").Value = infos.Agence
                sFE.UserFields.Fields.Item("U_IXVINOR_AgenceInt").Value = infos.AgenceInt
                sFE.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value = infos.HistoChantiers
                sFE.UserFields.Fields.Item("U_MARCHE").Value = infos.Marche
            End If
            ret = sFE.Update()
            If ret <> 0 Then
                SBOcomp.GetLastError(errCode, errMsg)
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, SBOTools.eMsgType.Information, False, "Opération annulée")
                Throw New ExceptionAnnulation("DegelContrat_Annulation : Impossible de réaffecter un equipement au client interne! Err#" & errCode.ToString & ":" & errMsg, False)
            Else
                SBOTools.AddLog("DegelContrat_Annulation : Mise à jour de la FE " & FEID.ToString & " effectuée", SBOTools.eMsgType.SuccessInfo)
            End If
        Next
        'modification des Contrats 
        SBOTools.AddLog("DegelContrat_Annulation : Modification des contrats de ces FE", SBOTools.eMsgType.RecordInfo)
        '==============================
        For Each CtrID In colContrats
            SBOTools.AddLog("DegelContrat_Annulation : Modification du contrat " & CtrID.ToString, SBOTools.eMsgType.RecordInfo)
            ' The alert text and date are cleared even when the contract below cannot be loaded.
            rs.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_AlerteTxt='' , U_AlerteDate='' where Code='" & CtrID.ToString & "'")
            ' A contract that GetByKey cannot load is skipped without an error.
            If sCS.GetByKey(CtrID) Then
                sCS.CustomerCode = cardCode
                sCS.Update()
                If SBOcomp.GetLastErrorCode() <> 0 Then
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, SBOTools.eMsgType.Information, False, "Opération annulée")
                    Throw New ExceptionAnnulation("DegelContrat_Annulation : Impossible de modifier le contrat " & CtrID.ToString & " : " & SBOcomp.GetLastErrorDescription, False)
                Else
                    SBOTools.AddLog("DegelContrat_Validation : Modification du contrat " & CtrID.ToString & " effectuée", SBOTools.eMsgType.RecordInfo)
                End If
            End If
        Next

        'Relinkage des FE
        SBOTools.AddLog("DegelContrat_Annulation : Relinkage des FE", SBOTools.eMsgType.RecordInfo)
        '================
        For Each FEID In colCards
            ' Cards are relinked only after the contract and card updates, mirroring the unlink
            ' done before them.
            If Not SBOTools.ReLinkCustomerEquipmentCard(FEID) Then
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, SBOTools.eMsgType.Information, False, "Opération annulée")
                Throw New ExceptionAnnulation("DegelContrat_Annulation : Echec lors du relinkage de la FE " & FEID.ToString & " : " & SBOTools.LastErrorString, False)
            End If
        Next
        ' Uses the same numeric ContractID as the Code of the contract's row that stores
        ' U_NUMDEVIS.
        rs.DoQuery("SELECT Code, U_NUMDEVIS FROM [@IXVINOR_CONTRATSERVICE] WHERE Code=" & CInt(sCSID))
        While rs.EoF = False
            Dim oDev As SAPbobsCOM.Documents = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
            ' If U_NUMDEVIS still equals AncienDevis, the old quotation was kept and its header is
            ' restored from InfosDevis. Otherwise the new quotation is closed through frmDevis.
            If Me.AncienDevis = rs.Fields.Item("U_NUMDEVIS").Value Then
                SBOTools.AddLog("DegelContrat_Annulation : Ancien devis conservé : Modification du devis modèle", SBOTools.eMsgType.RecordInfo)
                If oDev.GetByKey(AncienDevis) Then
                    oDev.DocDate = Me.InfosDevis.Item("DocDate")
                    oDev.CardCode = Me.InfosDevis.Item("CardCode")
                    oDev.Address2 = Me.InfosDevis.Item("Address2")
                    oDev.UserFields.Fields.Item("U_IXVINOR_Chantier").Value = Me.InfosDevis.Item("U_IXVINOR_Chantier")
                    ' U_MARCHE is applied only when InfosDevis holds it, so tables saved without
                    ' that key still restore the other fields.
                    If Me.InfosDevis.ContainsKey("U_MARCHE") Then
                        oDev.UserFields.Fields.Item("U_MARCHE").Value = Me.InfosDevis.Item("U_MARCHE")
                    End If

                    ' OrElse skips the line update when the header update fails. Both must
                    ' succeed, or the transaction is rolled back.
                    If Not oDev.Update() = 0 OrElse Not UpdateQuotationLineChantierByDocNum(rs.Fields.Item("U_NUMDEVIS").Value) Then
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, SBOTools.eMsgType.Information, False, "Opération annulée")
                        ' Released here as well because the throw below bypasses the release after
                        ' the If.
                        Runtime.InteropServices.Marshal.ReleaseComObject(oDev)
                        Throw New ExceptionAnnulation("DegelContrat_Annulation : Impossible de modifier le devis modèle avec les anciennes valeurs", False)
                    End If
                End If
            Else
                SBOTools.AddLog("DegelContrat_Annulation : Nouveau devis créer : Suppression du devis modèle (UI)", SBOTools.eMsgType.RecordInfo)
                frmDevis.CloseDevis(rs.Fields.Item("U_NUMDEVIS").Value)
            End If
            Runtime.InteropServices.Marshal.ReleaseComObject(oDev)
            ' rs2 is used because running a query on rs would replace the result set this loop is
            ' still reading. AncienDevis is written back in both branches.
            rs2.DoQuery("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS=" & ObsaTix.Objets.StrClean(Me.AncienDevis) & " WHERE Code=" & rs.Fields.Item("Code").Value.ToString)
            rs.MoveNext()
        End While
        ' The operation is marked undone inside the transaction, so the commit records it together
        ' with the data changes.
        Me.MarkAsUndone()
        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, SBOTools.eMsgType.Information, False, "Opération annulée")

        'suppression des PJ
        SBOTools.AddLog("DegelContrat_Annulation : Suppression des PJ", SBOTools.eMsgType.SuccessInfo)
        ' Attachment removal and key correction run after the commit, so a failure in either
        ' leaves the committed undo in place.
        RemovePJ()

        'corrige prochain numéro de contrat de service
        SBOTools.AddLog("DegelContrat_Annulation : Corrige le prochain numéro de contrat de service", SBOTools.eMsgType.SuccessInfo)
        If Not SBOTools.CorrectServiceContractNextKey() Then
            SBOTools.SetStatusBarMessage("LocaOne : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            ' The operation is already committed at this point. The user sees the last SBOTools
            ' error in the status bar before the exception is thrown.
            Throw New ExceptionAnnulation("Le dégel du contrat a été annulé, mais la correction des appels de service a échouée. Merci de contacter votre support.", True)
        End If

        SBOTools.AddLog("DegelContrat_Annulation : dégel annulé", SBOTools.eMsgType.RecordInfo)

        Finally
            ' Releases the COM objects created before the Try, whether the undo completed or
            ' threw.
            Runtime.InteropServices.Marshal.ReleaseComObject(rs)
            Runtime.InteropServices.Marshal.ReleaseComObject(rs2)
            Runtime.InteropServices.Marshal.ReleaseComObject(sFE)
            Runtime.InteropServices.Marshal.ReleaseComObject(sCS)
        End Try
    End Sub
    ''' <summary>
    ''' Returns a label that includes ContractID.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "Degel du contrat longue durée n°" & Me.ContractID
    End Function
#Region " Serialization/Deserialization "


#End Region
End Class
