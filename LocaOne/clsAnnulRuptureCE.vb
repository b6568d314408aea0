' Undoes a contract break by restoring the service contract and its related records from values
' saved in this object. The object is serialized through ISerializable, and DoAnnulation later
' replays the saved fields. First it refuses to run if the contract has service calls. Inside a
' single transaction it then sets the contract active, writes back its end date, duplicates the
' old quotation and links it to the contract, and restores the per-installation OINS fields. After
' the commit it marks the operation undone, removes attachments and corrects the service contract
' key. A failure in these last steps leaves the restore committed.
Imports LorriNo
Imports ObsaTix.Objets

<System.Serializable()> _
Friend Class clsAnnulRuptureCE
    Inherits clsAnnulation
    Implements System.Runtime.Serialization.ISerializable

    Public ContractID As String
    Public Client As String
    ''' <summary>
    ''' Matched against OQUT.DocNum, not DocEntry; if no quotation has this number, the quotation
    ''' step is skipped without error.
    ''' </summary>
    Public AncienDevis As String
    Public DateDeFinDuContrat As DateTime
    ''' <summary>
    ''' Keys are OINS insid values and values are the texts written back to U_IXVINOR_MotifPrl
    ''' (here) and U_MARCHE (LastMarche).
    ''' </summary>
    Public LastMotifPrl As New Hashtable
    Public LastMarche As New Hashtable

    Sub New()
        TypeOperation = enTypeOperation.RuptureCE
    End Sub

    ''' <summary>
    ''' Entry names must match those read by the deserialization constructor. Any failure, including
    ''' one in the base class, is replaced by a generic exception without the inner error.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            MyBase.GetObjectData(info, context)
            info.AddValue("ContractID", ContractID)
            info.AddValue("Client", Client)
            info.AddValue("AncienDevis", AncienDevis)
            info.AddValue("DateDeFinDuContrat", DateDeFinDuContrat)
            info.AddValue("LastMotifPrl", LastMotifPrl)
            info.AddValue("LastMarche", LastMarche)

        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    ''' <summary>
    ''' LastMarche is read in its own Try, so a stream with no LastMarche entry still loads, with
    ''' LastMarche = Nothing. A missing entry for any other field throws.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        Try
            ContractID = info.GetString("ContractID")
            Client = info.GetString("Client")
            AncienDevis = info.GetString("AncienDevis")
            DateDeFinDuContrat = info.GetDateTime("DateDeFinDuContrat")
            LastMotifPrl = CType(info.GetValue("LastMotifPrl", Type.GetType("System.Collections.Hashtable")), Hashtable)
        Catch ex As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try

        Try
            LastMarche = CType(info.GetValue("LastMarche", Type.GetType("System.Collections.Hashtable")), Hashtable)
        Catch ex As Exception
            LastMarche = Nothing
        End Try
       
    End Sub

    Public Overrides Sub DoAnnulation()

        Dim CardCode, TT As String
        Dim TestSQL As SAPbobsCOM.Recordset
        Dim RecSQL As SAPbobsCOM.Recordset
        Dim CESC As SAPbobsCOM.CustomerEquipmentCards
        Dim CS As SAPbobsCOM.ServiceContracts
        Dim retval, errCode, ContractStatus As Integer
        Dim errMsg As String = ""
        Dim retvalmsg As String = ""

        SBOTools.AddLog("RuptureCE_Annulation : Début", LogLevel.FULL)

        TestSQL = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        RecSQL = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        CESC = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oEquipmentCards)
        CS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

        TT = ContractID
        CardCode = Client

        ' Checked before StartTransaction, so refusing here needs no rollback.
        If checkServicesCallsOnCS(TT.ToString) Then
            Throw New ExceptionAnnulation("Validation impossible, un appel de service existe sur ce contrat", True)
        End If

        SBOTools.AddLog("RuptureCE_Annulation : mise à jour du status Actif et de la date d'expiration du contrat " & TT.ToString, LogLevel.Verbose)


        SBOTools.StartTransaction()

        ReactiveCS(TT, SAPbobsCOM.BoSvcContractStatus.bcs_Active, Nothing)

        'mise à jour du contrat de service
        If CS.GetByKey(CInt(TT)) = False Then
            ' Every failure path inside the transaction rolls back before throwing, so no
            ' exception leaves it open.
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Minimum, False, "Opération annulée")
            Throw New ExceptionAnnulation("RuptureCE_Annulation : Impossible d'accéder au contrat de service numéro " & TT.ToString, False)
        End If

        ' The date goes to the standard EndDate, to the user field U_IXVINOR_FINCTR, and through
        ' the loop below to every contract line.
        CS.EndDate = DateDeFinDuContrat
        CS.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = DateDeFinDuContrat

        Dim i As Integer
        For i = 0 To CS.Lines.Count - 1
            CS.Lines.SetCurrentLine(i)
            ' Copies the header EndDate just set, so each line ends on DateDeFinDuContrat.
            CS.Lines.EndDate = CS.EndDate
        Next

        ' Update returns 0 on success; any other value triggers GetLastError so the code and text
        ' appear in the exception.
        retval = CS.Update()
        If retval <> 0 Then
            SBOcomp.GetLastError(errCode, errMsg)
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Minimum, False, "Opération annulée")
            Throw New ExceptionAnnulation("RuptureCE_Annulation : Impossible d'annuler la rupture du contrat de service de location ! Err#" & errCode.ToString & ":" & errMsg, False)
        End If
        SBOTools.AddLog("RuptureCE_Annulation : Mise à jour du statut du contrat effectuée", LogLevel.Normal)

        Dim newQuotation As String
        ' If the quotation exists, it is duplicated into the series returned by
        ' GetSoucheDevisModele("U_SoucheE"). The DocNum of the new document (looked up by its
        ' returned DocEntry) is then stored in U_NumDevis of the contract row.
        TestSQL.DoQuery("Select DocEntry from OQUT where DocNum='" & Replace(AncienDevis, "'", "''") & "'")
        If TestSQL.EoF = False Then
            newQuotation = ""
            If newQuotation = "" Then
                newQuotation = SBOTools.DuplicateClosedQuotations(TestSQL.Fields.Item(0).Value.ToString, GetSoucheDevisModele("U_SoucheE"), True)
            End If
            ' An empty string from DuplicateClosedQuotations counts as failure: rollback, then an
            ' exception carrying SBOTools.LastErrorString.
            If newQuotation <> "" Then
                TestSQL.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_NumDevis = (Select DocNum from OQUT where docEntry='" & Replace(newQuotation, "'", "''") & "') where Code='" & Replace(TT, "'", "''") & "'")
            Else
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Minimum, False, "Opération annulée")
                Throw New ExceptionAnnulation("L'annulation de la rupture du contrat a échouée. Impossible de dupliquer le devis modèle : " & SBOTools.LastErrorString, True)
            End If
        End If

        ' Keys are read into the Integer i, so each key must convert to Integer.
        For Each i In LastMotifPrl.Keys
            TestSQL.DoQuery("Update OINS SET U_IXVINOR_MotifPrl='" & StrClean(LastMotifPrl(i)) & "' where insid=" & i.ToString)
        Next

        ' Nothing only when the object was deserialized without a LastMarche entry.
        If Not LastMarche Is Nothing Then
            For Each i In LastMarche.Keys
                ' NULLIF turns a saved empty value into NULL. For example, "" sets U_MARCHE =
                ' NULL, while "M1" sets it to 'M1'.
                TestSQL.DoQuery("Update OINS SET U_MARCHE=NULLIF('" & StrClean(LastMarche(i)) & "','') where insid=" & i.ToString)
            Next
        End If


        ' Commit happens before MarkAsUndone, RemovePJ and the key correction, so those steps run
        ' outside the transaction and their failure cannot undo the restore.
        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, LogLevel.Minimum, False, "Opération annulée")


        MarkAsUndone()

        SBOTools.AddLog("RuptureCE_Annulation : Suppression des PJ", LogLevel.Normal)
        RemovePJ()

        SBOTools.AddLog("RuptureCE_Annulation : Correction des appels de services", LogLevel.Verbose)

        ' On failure the error goes to the status bar and the exception tells the user the break
        ' was already undone.
        If Not SBOTools.CorrectServiceContractNextKey Then
            SBOTools.SetStatusBarMessage("LocaOne : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Long, True)
            Throw New ExceptionAnnulation("La rupture du contrat a été annulée, mais la correction des appels de service a échouée. Merci de contacter votre support.", True)
        End If

        SBOTools.AddLog("RuptureCE_Annulation : Rupture annulée", LogLevel.Verbose)
    End Sub

    ''' <summary>
    ''' Summary shown for this operation, including the reminder that a credit note for any penalty
    ''' invoice must be made by hand.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "Rupture du contrat d'entretien n°" & ContractID & " appartenant au client n°" & Client & vbCrLf & "Si une facture de pénalité a été éditée, la création de l'avoir devra être effectuée manuellement"
    End Function

End Class
