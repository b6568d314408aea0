' Reverses the extension of a long-duration rental contract. Serializable fields carry what was
' captured when the extension was made: both contract numbers, the end date, the renewal field,
' the previous quotation and the earlier visit frequency. DoAnnulation refuses to run when service
' calls exist, then opens an SBOTools transaction. It terminates the contract created by the
' extension, puts its equipment lines back on the original contract and restores the end date and
' user fields. It then replaces the quotation link and writes the old frequency back to the
' [@IXVINOR_CONTRATSERVICE] row. MarkAsUndone is committed with these changes; RemovePJ and the
' service-call correction follow.
Imports System.Runtime.Serialization
Imports LorriNo

<Serializable()> Friend Class clsAnnulProlongationLD
    Inherits clsAnnulation
    Implements ISerializable

    Public ContractID As String
    ''' <summary>
    ''' Nothing means the extension created no new contract, so termination and line transfer are
    ''' skipped.
    ''' </summary>
    Public NewContractID As String
    ''' <summary>
    ''' DocNum of the earlier quotation; when Nothing, quotation duplication is skipped and
    ''' OpenDevisUpdate is called instead during the frequency restore.
    ''' </summary>
    Public AncienDevis As String
    ''' <summary>
    ''' Earlier frequency quantity, inserted into SQL without quotes and so expected to be numeric
    ''' text.
    ''' </summary>
    Public U_FrequQte As String
    ''' <summary>
    ''' Earlier frequency unit, written back as a quoted string.
    ''' </summary>
    Public U_FrequUnite As String
    Public DatedeFin As DateTime
    Public AncienSuiviRen As String

    Public Sub New()
        MyBase.New()
        ' Each instance made this way is tagged with the ProlongationLD operation type.
        TypeOperation = enTypeOperation.ProlongationLD
    End Sub

    ''' <summary>
    ''' All seven fields are stored after the base data under the same keys the deserializing
    ''' constructor reads; any failure surfaces only as a plain Exception with a fixed message.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Try
            MyBase.GetObjectData(info, context)
            info.AddValue("ContractID", ContractID)
            info.AddValue("NewContractID", NewContractID)
            info.AddValue("AncienDevis", AncienDevis)
            info.AddValue("U_FrequQte", U_FrequQte)
            info.AddValue("U_FrequUnite", U_FrequUnite)
            info.AddValue("DatedeFin", DatedeFin)
            info.AddValue("AncienSuiviRen", AncienSuiviRen)
        Catch e As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub


    ''' <summary>
    ''' Keys are read in the order they were written, and the first missing one ends reading. For
    ''' example, if U_FrequQte is absent, the three fields before it are set, U_FrequQte,
    ''' U_FrequUnite and DatedeFin keep their defaults, and AncienSuiviRen becomes an empty string.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        Try
            ContractID = info.GetString("ContractID")
            NewContractID = info.GetString("NewContractID")
            AncienDevis = info.GetString("AncienDevis")
            U_FrequQte = info.GetString("U_FrequQte")
            U_FrequUnite = info.GetString("U_FrequUnite")
            DatedeFin = info.GetDateTime("DatedeFin")
            AncienSuiviRen = info.GetString("AncienSuiviRen")
        Catch e As Exception
            AncienSuiviRen = ""
        End Try
    End Sub

    ''' <summary>
    ''' The equipment IDs are read from the new contract before it is unlinked and terminated. Only
    ''' then is the original contract loaded into the same object, so the collected IDs can be
    ''' reattached to it. Failures before the commit roll back and throw; the last failure comes
    ''' after the commit.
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
        SBOTools.AddLog("ProlongationLD_Annulation : Début", enIXVINORTracelog.Deploiement)
        Dim oCTR As SAPbobsCOM.ServiceContracts
        oCTR = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        Dim oRS As SAPbobsCOM.Recordset
        oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        FE = ContractID
        ' Checked before the transaction starts, so a refusal leaves nothing to roll back.
        If checkServicesCallsOnCS(FE.ToString) Then
            Throw New ExceptionAnnulation("ProlongationLD_Annulation : Validation impossible, il existe un appel de service sur ce contrat", False)
        End If
        SBOTools.StartTransaction()
        If Not NewContractID Is Nothing Then
            ' A contract number such as X'9 is escaped to 'X''9' so the query stays valid.
            oRS.DoQuery("select InsID from CTR1 where ContractID='" & Replace(NewContractID, "'", "''") & "'")
            While Not oRS.EoF
                colNewFE.Add(oRS.Fields.Item(0).Value.ToString)
                oRS.MoveNext()
            End While

            'récupère les numéros de série des équipement pour les affecter au contrat initial
            'On supprime de l'historique les actions 
            If SBOTools.UnLinkServiceContract(NewContractID) AndAlso oCTR.GetByKey(NewContractID) Then
                ' Runs only if both the unlink and the load succeed; the contract is kept with
                ' status 3 and a termination date of now.
                oCTR.Status = CType(3, SAPbobsCOM.BoSvcContractStatus)
                oCTR.TerminationDate = Now
                If oCTR.Update() <> 0 Then
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enIXVINORTracelog.Deploiement, False, "Opération annulée")
                    Throw New ExceptionAnnulation("ProlongationLD_Annulation : Impossible de supprimer le contrat créer lors de la prolongation. Annulation impossible. " & SBOcomp.GetLastErrorDescription, False)
                Else
                    ' Removes the original contract's key from SBOTools' shared backup collection
                    ' after termination is saved; without the Contains test, Remove would throw
                    ' for a missing key.
                    If SBOTools.colBackupLinkServiceContract.Contains(FE) Then  'Correction bug#1420
                        SBOTools.colBackupLinkServiceContract.Remove(FE.ToString)
                    End If
                End If
            Else
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enIXVINORTracelog.Deploiement, False, "Opération annulée")
                Throw New ExceptionAnnulation("ProlongationLD_Annulation : Impossible de supprimer le contrat créer lors de la prolongation. Annulation impossible. " & SBOcomp.GetLastErrorDescription, False)
            End If
        End If

        SBOTools.AddLog("ProlongationLD_Annulation : Mise à jour du contrat de location", enIXVINORTracelog.Deploiement + 1)
        ' The original contract now replaces the terminated one in oCTR, and a failed load rolls
        ' back everything done so far.
        If Not oCTR.GetByKey(FE) Then
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enIXVINORTracelog.Deploiement, False, "Opération annulée")
            Throw New ExceptionAnnulation("ProlongationLD_Annulation : Impossible d'accéder au contrat de service numéro " & FE.ToString, False)
        Else

            For Each libelle In colNewFE
                oRS.DoQuery("select * from OINS where insid='" & Replace(libelle, "'", "''") & "'")
                If Not oRS.EoF Then
                    ' If the contract has no lines yet, the first reattached equipment fills the
                    ' current line instead of adding one.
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
            oCTR.EndDate = DatedeFin
            oCTR.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = DatedeFin
            oCTR.UserFields.Fields.Item("U_IXVINOR_SUIVIREN").Value = AncienSuiviRen

            ' Header and line end dates are aligned, so three lines in total give three updates
            ' before the single Update call.
            For i = 0 To oCTR.Lines.Count - 1
                oCTR.Lines.SetCurrentLine(i)
                oCTR.Lines.EndDate = oCTR.EndDate
            Next


            errCode = oCTR.Update
            If errCode <> 0 Then
                ' GetLastError is read before the rollback so the thrown text carries the code and
                ' message of the failed Update.
                SBOcomp.GetLastError(lastPO, strError)
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enIXVINORTracelog.Deploiement, False, "Opération annulée")
                Throw New ExceptionAnnulation("ProlongationLD_Annulation : Impossible d'annuler la prolongation du contrat de service de location ! Err#" & lastPO.ToString & ":" & strError, False)
            Else
                SBOTools.AddLog("ProlongationLD_Annulation : Mise à jour du contrat de location effectuée", enIXVINORTracelog.Deploiement + 2)
                If Not AncienDevis Is Nothing Then
                    SBOTools.AddLog("ProlongationLD_Annulation : Modification des Devis ", enIXVINORTracelog.Deploiement + 1)
                    ' Both contract rows are queried, and each quotation number found is closed
                    ' through the form.
                    oRS.DoQuery("Select U_NumDevis from [@IXVINOR_CONTRATSERVICE] where code in('" & Replace(FE, "'", "''") & "','" & Replace(NewContractID, "'", "''") & "')")
                    While Not oRS.EoF
                        SBOTools.AddLog("ProlongationLD_Annulation : Cloture du Devis (UI) " & oRS.Fields.Item(0).Value.ToString, enIXVINORTracelog.Deploiement + 1)
                        frmDevis.CloseDevis(oRS.Fields.Item(0).Value.ToString)
                        oRS.MoveNext()
                    End While
                    ' Looks up the DocEntry for the DocNum in AncienDevis; the duplicate and the
                    ' row update happen only if that quotation exists.
                    oRS.DoQuery("Select T1.DocEntry from OQUT T1 where DocNum='" & Replace(AncienDevis, "'", "''") & "'")
                    If Not oRS.EoF Then
                        SBOTools.AddLog("ProlongationLD_Annulation : duplication de l'ancien devis cloturé " & AncienDevis, enIXVINORTracelog.Deploiement + 1)
                        newdocnum = ""
                        If newdocnum = "" Then
                            newdocnum = SBOTools.DuplicateClosedQuotations(oRS.Fields.Item(0).Value.ToString, GetSoucheDevisModele("U_Souche"), True)
                        End If
                        ' The duplicate's DocEntry is mapped back to its DocNum and stored on the
                        ' original contract's row.
                        oRS.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_NumDevis=(select docnum from OQUT where docEntry='" & Replace(newdocnum, "'", "''") & "') where code='" & Replace(FE.ToString, "'", "''") & "'")
                    End If
                End If
                SBOTools.AddLog("ProlongationLD_Annulation : Modification de l'extention du CS", enIXVINORTracelog.Deploiement + 1)
                ' The frequency restore needs the original contract's row; if it is missing, the
                ' step is skipped without error.
                oRS.DoQuery("select * from [@IXVINOR_CONTRATSERVICE] where code='" & Replace(FE, "'", "''") & "'")
                If Not oRS.EoF Then
                    ' Frequency is restored only when both values are set.
                    If Not (U_FrequUnite Is Nothing Or U_FrequQte Is Nothing) Then
                        If AncienDevis Is Nothing Then
                            ' Only when no earlier quotation was saved is the row's current
                            ' quotation opened for update before the frequency changes.
                            frmDevis.OpenDevisUpdate(oRS.Fields.Item("U_numDevis").Value, "")
                        End If
                        ' Gives, for example, U_FrequUnite='M', U_FrequQte=3 for unit M and
                        ' quantity 3; the quantity is not quoted or escaped.
                        requete = "Update [@IXVINOR_CONTRATSERVICE] set U_FrequUnite='" & Replace(U_FrequUnite.ToString, "'", "''") & "',  U_FrequQte=" & U_FrequQte.ToString & " where code='" & Replace(FE.ToString, "'", "''") & "'"
                        SBOTools.AddLog("ProlongationLD_Annulation : " & requete, enIXVINORTracelog.Deploiement + 3)
                        oRS.DoQuery(requete)
                    End If
                End If
                ' MarkAsUndone runs inside the transaction and is committed with it; RemovePJ
                ' follows the commit.
                MarkAsUndone()
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, enIXVINORTracelog.Deploiement, False, "Opération annulée")
                RemovePJ()
                SBOTools.AddLog("ProlongationLD_Annulation : Correction des appels de service", enIXVINORTracelog.Deploiement + 1)
                ' Runs after the commit, so a failure here leaves the reversal in place and raises
                ' the exception built with True.
                If Not SBOTools.CorrectServiceContractNextKey Then
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, enIXVINORTracelog.Deploiement, False, "Opération annulée")
                    Throw New ExceptionAnnulation("La prolongation du contrat de location a été annulé, mais la correction des appels de service a échouée. Merci de contacter votre support.", True)
                End If
                SBOTools.AddLog("ProlongationLD_Annulation : prolongation annulé", enIXVINORTracelog.Deploiement + 1)
            End If
        End If


    End Sub


    ''' <summary>
    ''' With ContractID 7 and NewContractID 8, a warning line is added saying that contract 8 will
    ''' be removed and its equipment returned to contract 7.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim [lib] As String = "Prolongation du contrat longue durée n°" & ContractID
        If Not NewContractID Is Nothing Then
            [lib] = [lib] & vbCrLf & "Attention : le contrat de service n°" & NewContractID & " sera supprimé, et la(es) FE réintégrée(s) au contrat initial (n°" & ContractID & ") lors de l'annulation"
        End If
        Return [lib]
    End Function

End Class
