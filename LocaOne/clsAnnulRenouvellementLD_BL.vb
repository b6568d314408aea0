''' <summary>
''' Undoes a lease renewal built from delivery notes, and keeps the data it needs across binary
''' serialization. The deserialization constructor and GetObjectData carry BaseContractID,
''' IsDealRenew and AncienSuiviRen on top of the base class state, and ToString turns ColNewCS and
''' ColBLs into a readable summary. DoAnnulation first closes the quotation at DevisModele. Then,
''' inside one transaction, it calls SupprimeCScréés and RestaureFEetCS, resets each delivery note,
''' restores the base contract's renewal fields and, for a deal renewal, points the service contract
''' to a fresh copy of its quotation. It calls MarkAsUndone before the commit and removes
''' attachments after it.
''' </summary>
<Serializable()> Friend Class clsAnnulRenouvellementLD_BL
    Inherits clsAnnulMiseEnServiceLD_BL

    Public BaseContractID As String

    ''' <summary>
    ''' When True, DoAnnulation also duplicates the service contract's quotation, and ToString can
    ''' report a modification instead of a creation.
    ''' </summary>
    Public IsDealRenew As Boolean = False

    ''' <summary>
    ''' Value written back into U_IXVINOR_SUIVIREN of the base contract. DoAnnulation writes
    ''' Nothing, or "NULL" in any casing, as an empty string.
    ''' </summary>
    Public AncienSuiviRen As String


    Public Sub New()

        TypeOperation = enTypeOperation.RenouvellementLD_BL

    End Sub


    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        IsDealRenew = False

        ' The two groups are read in separate blocks, so a stream lacking one group still loads.
        ' If either entry of this group is missing, IsDealRenew falls back to False, and
        ' BaseContractID keeps whatever was read before the failure.
        Try
            BaseContractID = info.GetString("BaseContractID")
            IsDealRenew = info.GetBoolean("IsDealRenew")
        Catch e As Exception
            IsDealRenew = False
        End Try

        Try
            AncienSuiviRen = info.GetString("AncienSuiviRen")
        Catch e As Exception
            AncienSuiviRen = Nothing
        End Try
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Base state is written first. These key names must match the reads in the deserialization
        ' constructor, and any failure is rethrown as a generic exception that does not carry the
        ' original one.
        MyBase.GetObjectData(info, context)
        Try
            info.AddValue("BaseContractID", BaseContractID)
            info.AddValue("IsDealRenew", IsDealRenew)
            info.AddValue("AncienSuiviRen", AncienSuiviRen)
        Catch e As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    Public Overrides Function ToString() As String
        Dim strRes As String

        strRes = "Renouvellement du contrat " & BaseContractID & " : "

        ' With several contracts, each number is appended with ", " and the last two characters
        ' are cut. For example, 12 and 15 give "création des contrats de location 12, 15".
        If (ColNewCS.Count > 1) Then
            strRes &= "création des contrats de location "
            Dim i As Integer

            For Each i In ColNewCS
                strRes &= i.ToString & ", "
            Next

            strRes = strRes.Substring(0, strRes.Length - 2)
        Else
            ' Otherwise one entry is expected at index 1. It reads as a modification only for a
            ' deal renewal whose number is already a key of InfosCSs.
            If IsDealRenew AndAlso InfosCSs.ContainsKey(ColNewCS(1)) Then
                strRes &= "modification"
            Else
                strRes &= "création"
            End If

            strRes = strRes & " du contrat de location " & ColNewCS(1).ToString()
        End If

        strRes &= " depuis "

        ' Same joining for the delivery notes. For example, BLs 40 and 41 give " depuis les BLs
        ' 40, 41".
        If (ColBLs.Count > 1) Then
            strRes &= "les BLs "

            Dim i As Integer

            For Each i In ColBLs
                strRes &= i.ToString & ", "
            Next

            strRes = strRes.Substring(0, strRes.Length - 2)
        Else
            strRes &= "le BL " & ColBLs(1).ToString
        End If

        Return strRes
    End Function

    Public Overrides Sub DoAnnulation()
        Dim AnnulString As String = "Annulation Renouvellement LLD depuis BL"

        Dim NumBl As Integer
        Dim iRes As Integer
        Dim iErr As Integer
        Dim sRes As String = ""
        Dim BL As SAPbobsCOM.Documents
        Dim stQuery As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        'docentry du devis

        LorriNo.SBOTools.AddLog(AnnulString & " : Début", LorriNo.logSeverity.Info)

        ' The DevisModele quotation is closed by its DocNum before the transaction starts, so a
        ' later rollback does not reopen it. Quotes are doubled so the value stays inside the SQL
        ' literal.
        stQuery.DoQuery("select DocNum from OQUT where docEntry='" & Replace(DevisModele, "'", "''") & "'")

        If Not stQuery.EoF Then
            frmDevis.CloseDevis(stQuery.Fields.Item(0).Value.ToString)
        End If


        ' Everything up to the commit shares this transaction, so a failed delivery-note update or
        ' a failed duplication also rolls back the work of SupprimeCScréés and RestaureFEetCS.
        LorriNo.SBOTools.StartTransaction()


        SupprimeCScréés(AnnulString)

        RestaureFEetCS(AnnulString)

        LorriNo.SBOTools.AddLog(AnnulString & " : Annulation des modifications des BL", LorriNo.logSeverity.SQLOperation)

        For Each NumBl In ColBLs

            LorriNo.SBOTools.AddLog(AnnulString & " : Annulation des modifications du BL " & NumBl.ToString, LorriNo.logSeverity.Low)

            BL = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDeliveryNotes)
            BL.GetByKey(NumBl)

            BL.UserFields.Fields.Item("U_IXVINOR_MES").Value = "N"

            iRes = BL.Update
            ' A non-zero result rolls back and leaves with only a status bar message. No exception
            ' reaches the caller, and MarkAsUndone is not called.
            If (iRes <> 0) Then
                SBOcomp.GetLastError(iErr, sRes)
                LorriNo.SBOTools.SetStatusBarMessage("LocaOne : Impossible d'annuler les modification du BL! Err#" & iErr.ToString & ":" & sRes, CType(5, SAPbouiCOM.BoMessageTime), True)
                LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LorriNo.logSeverity.Info, False, "Opération annulée")

                Exit Sub
            End If
            LorriNo.SBOTools.AddLog(AnnulString & " : Modification du BL " & NumBl.ToString & " effectuée", LorriNo.logSeverity.Low)
        Next

        If (AncienSuiviRen Is Nothing OrElse AncienSuiviRen.ToUpper = "NULL") Then
            AncienSuiviRen = ""
        End If

        stQuery.DoQuery("UPDATE OCTR SET U_IXVINOR_CTRREN='', U_IXVINOR_SUIVIREN='" & ObsaTix.Objets.StrClean(AncienSuiviRen) & "' WHERE ContractID='" & Replace(BaseContractID.ToString, "'", "''") & "'")
        Dim NewSouche As String

        If Me.IsDealRenew Then
            ' Finds the DocEntry of the quotation whose DocNum is stored in U_NumDevis. With no
            ' match, the duplication is skipped and the undo still commits.
            stQuery.DoQuery("Select DocEntry from OQUT where DocNum in (SELECT U_NumDevis from [@IXVINOR_CONTRATSERVICE] where code ='" & Replace(BaseContractID, "'", "''") & "')")

            If Not stQuery.EoF Then
                NewSouche = LorriNo.SBOTools.DuplicateClosedQuotations(stQuery.Fields.Item(0).Value.ToString, GetSoucheDevisModele("U_Souche"), True)

                ' A non-empty result is used as the DocEntry of the copy, and the copy's DocNum
                ' replaces U_NumDevis. An empty result rolls back and throws ExceptionAnnulation
                ' with the last tool error.
                If (NewSouche <> "") Then
                    stQuery.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_NumDevis = (Select DocNum from OQUT where docEntry='" & Replace(NewSouche, "'", "''") & "') where Code='" & Replace(BaseContractID, "'", "''") & "'")
                Else
                    LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LorriNo.logSeverity.Info, False, "Opération annulée")
                    Throw New ExceptionAnnulation("L'annulation du renouvellement du contrat a échouée. Impossible de dupliquer le devis modèle : " & LorriNo.SBOTools.LastErrorString, True)
                End If
            End If
        End If


        ' Reached only after every step above has succeeded, and still inside the transaction.
        MarkAsUndone()

        LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, LorriNo.logSeverity.Info, False, "Opération annulée")


        LorriNo.SBOTools.AddLog(AnnulString & " : Suppression des pièces jointes", LorriNo.logSeverity.SQLOperation)
        ' Runs after the commit, so a failure here cannot roll back the undo.
        RemovePJ()


        LorriNo.SBOTools.AddLog(AnnulString & " : Fin", LorriNo.logSeverity.Info)

    End Sub
End Class
