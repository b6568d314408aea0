' Reverses the extension of a service contract and keeps, across serialization, what was captured
' when the extension was made: the contract numbers, end date, renewal field and previous
' quotation. DoAnnulation first refuses to run if service calls exist. It then, inside one
' SBOTools transaction, terminates the contract the extension created and moves its equipment
' lines back onto the original contract. It restores the original contract's end date and renewal
' field and rebuilds its quotation link. Each failure before the commit rolls back and throws
' ExceptionAnnulation.
Imports System.Runtime.Serialization
Imports LorriNo

<Serializable()> Friend Class clsAnnulProlongationCE
    Inherits clsAnnulation
    Implements ISerializable

    ''' <summary>
    ''' Key of the original contract, which gets its equipment back and its old end date restored.
    ''' </summary>
    Public ContractID As String
    ''' <summary>
    ''' Contract created by the extension; Nothing means there is none, and the
    ''' terminate-and-reattach step is skipped.
    ''' </summary>
    Public NewContractID As String
    ''' <summary>
    ''' End date written back to the contract header, its U_IXVINOR_FINCTR user field and every
    ''' contract line.
    ''' </summary>
    Public DateDeFin As DateTime
    ''' <summary>
    ''' Value restored into the contract's U_IXVINOR_SUIVIREN user field.
    ''' </summary>
    Public AncienSuiviRen As String
    ''' <summary>
    ''' DocNum of the quotation in use before the extension; Nothing skips all quotation handling in
    ''' DoAnnulation.
    ''' </summary>
    Public AncienDevis As String

    Public Sub New()
        MyBase.New()
        ' The operation type is set here, so every instance built with this constructor carries
        ' the ProlongationCE type before any field is filled.
        TypeOperation = enTypeOperation.ProlongationCE
    End Sub
    ''' <summary>
    ''' The base data is written first, then the five fields under keys that the deserializing
    ''' constructor reads back. Any exception, from the base or from here, is replaced by a plain
    ''' Exception with a fixed message and no inner exception.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Try
            MyBase.GetObjectData(info, context)
            info.AddValue("ContractID", ContractID)
            info.AddValue("DateDeFin", DateDeFin)
            info.AddValue("NewContractID", NewContractID)
            info.AddValue("AncienSuiviRen", AncienSuiviRen)
            info.AddValue("AncienDevis", AncienDevis)
        Catch e As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    ''' <summary>
    ''' Keys are read in the order they were written; a missing AncienSuiviRen is skipped, and reading stops at any other missing one. A
    ''' stream that lacks only AncienSuiviRen keeps the other four values and gets an empty string
    ''' for it.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        Try
            ContractID = info.GetString("ContractID")
            DateDeFin = info.GetDateTime("DateDeFin")
            NewContractID = info.GetString("NewContractID")
            Try
                AncienSuiviRen = info.GetString("AncienSuiviRen")
            Catch
                AncienSuiviRen = ""
            End Try
            AncienDevis = info.GetString("AncienDevis")
        Catch e As Exception
            AncienSuiviRen = ""
        End Try

    End Sub


    ''' <summary>
    ''' The order of the steps matters. Equipment IDs are read from the new contract before it is
    ''' unlinked and terminated. The original contract is reloaded into the same object only
    ''' afterwards. Quotations are handled once the contract update has succeeded. Service-call
    ''' numbering is corrected after the commit.
    ''' </summary>
    Public Overrides Sub DoAnnulation()
        Dim libelle As String
        Dim FE As String
        Dim i As Integer
        Dim requete As String = ""
        Dim errCode As Integer
        Dim lastPO As Integer
        Dim strError As String = ""
        Dim colNewFE As New Collection
        Dim newdocnum As String
        SBOTools.AddLog("ProlongationCE_Annulation : Début", enIXVINORTracelog.Deploiement)
        Dim oCTR As SAPbobsCOM.ServiceContracts
        ' One ServiceContracts object serves both contracts, and one Recordset serves every query,
        ' so each GetByKey or DoQuery replaces what the object held before.
        oCTR = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        Dim oRS As SAPbobsCOM.Recordset
        oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        FE = ContractID
        ' This check runs before StartTransaction, so refusing here needs no rollback.
        If checkServicesCallsOnCS(FE.ToString) Then
            Throw New ExceptionAnnulation("ProlongationCE_Annulation : Validation impossible, il existe un appel de service sur ce contrat", False)
        End If
        SBOTools.StartTransaction()
        If Not NewContractID Is Nothing Then
            ' Single quotes are doubled to keep the value inside the SQL literal; for example, A'1
            ' becomes 'A''1'.
            oRS.DoQuery("select InsID from CTR1 where ContractID='" & Replace(NewContractID, "'", "''") & "'")
            While Not oRS.EoF
                colNewFE.Add(oRS.Fields.Item(0).Value.ToString)
                oRS.MoveNext()
            End While

            'récupère les numéros de série des équipement pour les affecter au contrat initial
            'On supprime de l'historique les actions 
            If SBOTools.UnLinkServiceContract(NewContractID) AndAlso oCTR.GetByKey(NewContractID) Then
                ' This is reached only when the unlink succeeds and the new contract loads;
                ' AndAlso skips GetByKey after a failed unlink. The contract is not removed
                ' through the API; it gets status 3 and a termination date of now.
                oCTR.Status = CType(3, SAPbobsCOM.BoSvcContractStatus)
                oCTR.TerminationDate = Now
                If oCTR.Update() <> 0 Then
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enIXVINORTracelog.Deploiement, False, "Opération annulée")
                    Throw New ExceptionAnnulation("ProlongationCE_Annulation : Impossible de supprimer le contrat créer lors de la prolongation. Annulation impossible. " & SBOcomp.GetLastErrorDescription, False)
                Else
                    ' Contains guards Remove, because Collection.Remove throws for a key that is
                    ' absent from SBOTools' shared backup collection.
                    If SBOTools.colBackupLinkServiceContract.Contains(FE) Then  'Correction bug#1420
                        SBOTools.colBackupLinkServiceContract.Remove(FE.ToString)
                    End If
                End If
            Else
                ' Covers both a failed unlink and a failed load of the new contract, with the same
                ' message.
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enIXVINORTracelog.Deploiement, False, "Opération annulée")
                Throw New ExceptionAnnulation("ProlongationCE_Annulation : Impossible de supprimer le contrat créer lors de la prolongation. Annulation impossible. " & SBOcomp.GetLastErrorDescription, False)
            End If
        End If

        SBOTools.AddLog("ProlongationCE_Annulation : Mise à jour du contrat de location", enIXVINORTracelog.Deploiement + 1)
        ' This load replaces the terminated contract in oCTR, so the line edits below apply to the
        ' original contract.
        If Not oCTR.GetByKey(FE) Then
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enIXVINORTracelog.Deploiement, False, "Opération annulée")
            Throw New ExceptionAnnulation("ProlongationCE_Annulation : Impossible d'accéder au contrat de service numéro " & FE.ToString, False)
        Else

            ' Each equipment ID collected from the new contract is looked up in OINS, and its
            ' serial numbers, item code, name and group are copied onto a line of the original
            ' contract. IDs not found in OINS are skipped.
            For Each libelle In colNewFE
                oRS.DoQuery("select * from OINS where insid='" & Replace(libelle, "'", "''") & "'")
                If Not oRS.EoF Then
                    ' A line is appended only when the contract already has lines; otherwise the
                    ' first equipment fills the current line.
                    If oCTR.Lines.Count > 0 Then
                        oCTR.Lines.Add()
                    End If
                    oCTR.Lines.InternalSerialNum = oRS.Fields.Item("InternalSN").Value
                    oCTR.Lines.ItemCode = oRS.Fields.Item("ItemCode").Value
                    oCTR.Lines.ItemName = oRS.Fields.Item("ItemName").Value
                    oCTR.Lines.ItemGroup = oRS.Fields.Item("ItemGroup").Value
                    oCTR.Lines.ManufacturerSerialNum = oRS.Fields.Item("manufSN").Value
                End If
                oRS.MoveNext()
            Next
            oCTR.EndDate = DateDeFin

            oCTR.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = DateDeFin
            oCTR.UserFields.Fields.Item("U_IXVINOR_SUIVIREN").Value = AncienSuiviRen

            ' Every line gets the header end date, including those just reattached; with two
            ' existing lines and one added, i runs from 0 to 2.
            For i = 0 To oCTR.Lines.Count - 1
                oCTR.Lines.SetCurrentLine(i)
                oCTR.Lines.EndDate = oCTR.EndDate
            Next


            errCode = oCTR.Update
            If errCode <> 0 Then
                ' The error code and its text are fetched before the rollback, so the message
                ' reports the failed Update.
                SBOcomp.GetLastError(lastPO, strError)
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enIXVINORTracelog.Deploiement, False, "Opération annulée")
                Throw New ExceptionAnnulation("ProlongationCE_Annulation : Impossible d'annuler la prolongation du contrat de service de location ! Err#" & lastPO.ToString & ":" & strError, False)
            Else
                SBOTools.AddLog("ProlongationCE_Annulation : Mise à jour du contrat de location effectuée", enIXVINORTracelog.Deploiement + 2)
                If Not AncienDevis Is Nothing Then
                    SBOTools.AddLog("ProlongationCE_Annulation : Modification des Devis ", enIXVINORTracelog.Deploiement + 1)
                    ' The quotations referenced by both the original and the new contract rows are
                    ' closed, one CloseDevis call per row returned.
                    oRS.DoQuery("Select U_NumDevis from [@IXVINOR_CONTRATSERVICE] where code in('" & Replace(FE, "'", "''") & "','" & Replace(NewContractID, "'", "''") & "')")
                    While Not oRS.EoF
                        SBOTools.AddLog("ProlongationCE_Annulation : Cloture du Devis (UI) " & oRS.Fields.Item(0).Value.ToString, enIXVINORTracelog.Deploiement + 1)
                        frmDevis.CloseDevis(oRS.Fields.Item(0).Value.ToString)
                        oRS.MoveNext()
                    End While
                    ' AncienDevis is a DocNum, so its DocEntry is looked up first; if no quotation
                    ' matches, no duplicate is made and the contract row keeps its value.
                    oRS.DoQuery("Select T1.DocEntry from OQUT T1 where DocNum='" & Replace(AncienDevis, "'", "''") & "'")
                    If Not oRS.EoF Then
                        SBOTools.AddLog("ProlongationCE_Annulation : duplication de l'ancien devis cloturé " & AncienDevis, enIXVINORTracelog.Deploiement + 1)
                        newdocnum = ""
                        If newdocnum = "" Then
                            ' The closed quotation is duplicated using the series from
                            ' GetSoucheDevisModele, and the returned value is treated as the new
                            ' DocEntry.
                            newdocnum = SBOTools.DuplicateClosedQuotations(oRS.Fields.Item(0).Value.ToString, GetSoucheDevisModele("U_Souche"), True)
                        End If
                        ' The subquery turns the duplicate's DocEntry back into a DocNum, which is
                        ' stored as the original contract's quotation number.
                        oRS.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_NumDevis=(select docnum from OQUT where docEntry='" & Replace(newdocnum, "'", "''") & "') where code='" & Replace(FE.ToString, "'", "''") & "'")
                    End If
                End If
                ' MarkAsUndone is called while the transaction is still open, so it is committed
                ' with the contract changes; RemovePJ runs after the commit.
                MarkAsUndone()
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, enIXVINORTracelog.Deploiement, False, "Opération annulée")
                RemovePJ()
                SBOTools.AddLog("ProlongationCE_Annulation : Correction des appels de service", enIXVINORTracelog.Deploiement + 1)
                ' This correction runs after the commit, so the reversal already stands; its
                ' exception is the only one here built with True.
                If Not SBOTools.CorrectServiceContractNextKey Then
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enIXVINORTracelog.Deploiement, False, "Opération annulée")
                    Throw New ExceptionAnnulation("La prolongation du contrat d'entretien a été annulé, mais la correction des appels de service a échouée. Merci de contacter votre support.", True)
                End If
                SBOTools.AddLog("ProlongationCE_Annulation : prolongation annulé", enIXVINORTracelog.Deploiement + 1)
            End If
        End If
    End Sub


    ''' <summary>
    ''' With ContractID 12 and NewContractID 15, the text gains a second line saying that contract
    ''' 15 will be removed and its equipment returned to contract 12.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim [lib] As String = "Prolongation du contrat d'entretien n°" & ContractID
        If Not NewContractID Is Nothing Then
            [lib] = [lib] & vbCrLf & "Attention : le contrat d'entretien n°" & NewContractID & " sera supprimé, et la(es) FE réintégrée(s) au contrat initial (n°" & ContractID & ") lors de l'annulation"
        End If
        Return [lib]
    End Function

End Class
