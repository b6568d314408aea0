' Undoes a long-duration contract break using the same sequence as clsAnnulRuptureCE. It checks
' for service calls first, then opens one transaction. In it, it reactivates the contract,
' rewrites its end dates and duplicates the old quotation. It also restores the OINS fields from
' the saved hashtables. After the commit it marks the operation undone, removes attachments and
' corrects the service contract key. The differences are the quotation series field ("U_Souche"),
' the operation type, the texts, and that lines take DateDeFinDuContrat directly.
Imports LorriNo
Imports ObsaTix.Objets

<System.Serializable()> _
Friend Class clsAnnulRuptureLD
    Inherits clsAnnulation
    Implements System.Runtime.Serialization.ISerializable

    Public ContractID As String
    Public Client As String
    Public AncienDevis As String
    Public DateDeFinDuContrat As DateTime
    ''' <summary>
    ''' insid → value to restore. LastMarche may become Nothing after deserialization, and
    ''' DoAnnulation then skips it.
    ''' </summary>
    Public LastMotifPrl As New Hashtable
    Public LastMarche As New Hashtable

    ''' <summary>
    ''' Sets the operation type the base class works with for this undo.
    ''' </summary>
    Sub New()
        TypeOperation = enTypeOperation.RuptureLD
    End Sub

    ''' <summary>
    ''' Entries are written in a different order than in clsAnnulRuptureCE. This has no effect,
    ''' because the constructor reads them back by name.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            MyBase.GetObjectData(info, context)
            info.AddValue("LastMotifPrl", LastMotifPrl)
            info.AddValue("LastMarche", LastMarche)
            info.AddValue("ContractID", ContractID)
            info.AddValue("Client", Client)
            info.AddValue("AncienDevis", AncienDevis)
            info.AddValue("DateDeFinDuContrat", DateDeFinDuContrat)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    ''' <summary>
    ''' Only the LastMarche read may fail quietly, leaving it Nothing; a failure on any other field
    ''' throws a generic exception.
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

        SBOTools.AddLog("RuptureLD_Annulation : Début", LogLevel.FULL)

        TestSQL = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        RecSQL = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        CESC = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oEquipmentCards)
        CS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

        TT = ContractID
        CardCode = Client

        ' Runs before the transaction starts, so this refusal leaves nothing to roll back.
        If checkServicesCallsOnCS(TT.ToString) Then
            Throw New ExceptionAnnulation("Validation impossible, un appel de service existe sur ce contrat", True)
        End If


        SBOTools.StartTransaction()


        SBOTools.AddLog("RuptureLD_Annulation : mise à jour du status Actif et de la date d'expiration du contrat " & TT.ToString, LogLevel.Verbose)


        ReactiveCS(ContractID, SAPbobsCOM.BoSvcContractStatus.bcs_Active, Nothing)


        'mise à jour du contrat de service
        If CS.GetByKey(CInt(TT)) = False Then
            ' Rolls back before throwing so the transaction opened above does not stay pending.
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Minimum, False, "Opération annulée")
            Throw New ExceptionAnnulation("RuptureLD_Annulation : Impossible d'accéder au contrat de service numéro " & TT.ToString, False)
        End If

        CS.EndDate = DateDeFinDuContrat
        CS.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = DateDeFinDuContrat

        Dim i As Integer
        For i = 0 To CS.Lines.Count - 1
            CS.Lines.SetCurrentLine(i)
            ' Assigned from DateDeFinDuContrat directly, the same value just put on the header.
            CS.Lines.EndDate = DateDeFinDuContrat
        Next

        ' A non-zero result is turned into an exception carrying GetLastError's code and message,
        ' after a rollback.
        retval = CS.Update()
        If retval <> 0 Then
            SBOcomp.GetLastError(errCode, errMsg)
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Minimum, False, "Opération annulée")
            Throw New ExceptionAnnulation("RuptureLD_Annulation : Impossible d'annuler la rupture du contrat de service de location ! Err#" & errCode.ToString & ":" & errMsg, False)
        End If
        SBOTools.AddLog("RuptureLD_Annulation : Mise à jour du statut du contrat effectuée", LogLevel.Normal)

        Dim newQuotation As String
        TestSQL.DoQuery("Select DocEntry from OQUT where DocNum='" & Replace(AncienDevis, "'", "''") & "'")
        If TestSQL.EoF = False Then
            ' The duplicate goes into the series read from "U_Souche" rather than "U_SoucheE". An
            ' empty result means failure and leads to rollback below.
            newQuotation = SBOTools.DuplicateClosedQuotations(TestSQL.Fields.Item(0).Value.ToString, GetSoucheDevisModele("U_Souche"), True)
            If newQuotation <> "" Then
                ' Stores the DocNum of the duplicated quotation, found from the returned DocEntry,
                ' on the contract row whose Code is TT.
                TestSQL.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_NumDevis = (Select DocNum from OQUT where docEntry='" & Replace(newQuotation, "'", "''") & "') where Code='" & Replace(TT, "'", "''") & "'")
            Else
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Minimum, False, "Opération annulée")
                Throw New ExceptionAnnulation("L'annulation de la rupture du contrat a échouée. Impossible de dupliquer le devis modèle : " & SBOTools.LastErrorString, True)
            End If
        End If

        ' Each key is converted to Integer through i and used unquoted as the insid value.
        For Each i In LastMotifPrl.Keys
            TestSQL.DoQuery("Update OINS SET U_IXVINOR_MotifPrl='" & StrClean(LastMotifPrl(i)) & "' where insid=" & i.ToString)
        Next

        If Not LastMarche Is Nothing Then
            For Each i In LastMarche.Keys
                ' An empty saved value becomes NULL through NULLIF instead of an empty string.
                TestSQL.DoQuery("Update OINS SET U_MARCHE=NULLIF('" & StrClean(LastMarche(i)) & "','') where insid=" & i.ToString)
            Next
        End If


        ' From here on, nothing can roll back the contract restore.
        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, LogLevel.Minimum, False, "Opération annulée")

        MarkAsUndone()

        SBOTools.AddLog("RuptureLD_Annulation : Suppression des PJ", LogLevel.Normal)
        RemovePJ()

        SBOTools.AddLog("RuptureLD_Annulation : Correction des appels de services", LogLevel.Verbose)

        ' If this fails, the status bar shows LastErrorString and the exception says the undo
        ' itself succeeded.
        If Not SBOTools.CorrectServiceContractNextKey Then
            SBOTools.SetStatusBarMessage("LocaOne : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Long, True)
            Throw New ExceptionAnnulation("La rupture du contrat a été annulée, mais la correction des appels de service a échouée. Merci de contacter votre support.", True)
        End If

        SBOTools.AddLog("RuptureLD_Annulation : Rupture annulée", LogLevel.Verbose)
    End Sub

    ''' <summary>
    ''' Summary text for this operation, with the reminder about manually creating a credit note for
    ''' a penalty invoice.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "Rupture du contrat longue durée n°" & ContractID & " appartenant au client n°" & Client & vbCrLf & "Si une facture de pénalité a été éditée, la création de l'avoir devra être effectuée manuellement"
    End Function

End Class
