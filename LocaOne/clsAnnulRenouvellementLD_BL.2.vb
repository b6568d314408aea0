' Undoes a lease renewal that was created from delivery notes, adding the renewed contract's ID to
' the base-class undo. BaseContractID is serialized with the base state, under the same key the
' deserializing constructor reads back. DoAnnulation first closes the template quote form. Then,
' in one transaction, it removes the created contracts, restores earlier documents, resets each
' delivery note's flag and restores the base contract's renewal fields. A failed note update rolls
' everything back, and attachments are removed only after the commit.
Imports System.Runtime.Serialization
Imports LorriNo
Imports SAPbobsCOM

<Serializable()> Class clsAnnulRenouvellementLD_BL
    Inherits clsAnnulMiseEnServiceLD_BL

    Sub New()
        TypeOperation = clsAnnulation.enTypeOperation.RenouvellementLD_BL
    End Sub
    ''' <summary>
    ''' Restores the base state first, then BaseContractID; any read failure is rethrown as a
    ''' generic exception, and the original exception is lost.
    ''' </summary>
    Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        Try
            BaseContractID = info.GetString("BaseContractID")
        Catch ex As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub

    ''' <summary>
    ''' Writes BaseContractID under the same key the deserializing constructor reads, so renaming
    ''' either side breaks restoring saved operations.
    ''' </summary>
    Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
        Try
            info.AddValue("BaseContractID", BaseContractID)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    Overrides Function ToString() As String
        Dim chaine As String
        Dim i As Integer

        chaine = "Renouvellement du contrat " & BaseContractID & " : "

        ' With several new contracts, every one is listed; otherwise the single one is taken by
        ' index 1.
        If ColNewCS.Count > 1 Then
            chaine = chaine & "création des contrats de location "
            For Each i In ColNewCS
                chaine = chaine & i.ToString() & ", "
            Next
            ' Drops the trailing ", ", so contracts 12 and 13 give "location 12, 13".
            chaine = chaine.Substring(0, chaine.Length - 2)
        Else
            chaine = chaine & "création du contrat de location " & ColNewCS(1).ToString
        End If

        chaine = chaine & " depuis "

        If ColBLs.Count > 1 Then
            chaine = chaine & "les BLs "
            For Each i In ColBLs
                chaine = chaine & i.ToString() & ", "
            Next
            chaine = chaine.Substring(0, chaine.Length - 2)
        Else
            chaine = chaine & "le BL " & ColBLs(1).ToString
        End If

        Return chaine
    End Function

    Overrides Sub DoAnnulation()
        Dim CSClone As SAPbobsCOM.Documents
        Dim rl1 As Recordset
        Dim code, lerr As Integer
        Dim cmsg As String = ""
        Dim CompteurLoop As Integer
        Dim operationName As String = "Annulation Renouvellement LLD depuis BL"
        rl1 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        SBOTools.AddLog(operationName & " : Début", 3)

        ' The apostrophes in the quote key are doubled; if the quote exists, its form is closed
        ' before any data change starts.
        rl1.DoQuery("select DocNum from OQUT where docEntry='" & Replace(CStr(DevisModele), "'", "''") & "'")
        If Not rl1.EoF Then
            frmDevis.CloseDevis(rl1.Fields.Item(0).Value.ToString())
        End If

        ' Everything up to the commit is one transaction, so a failed delivery-note update also
        ' undoes the contract deletions and restorations.
        SBOTools.StartTransaction()

        SupprimeCScréés(operationName)

        RestaureFEetCS(operationName)

        'Revenir sur les modifs des BLs
        SBOTools.AddLog(operationName & " : Annulation des modifications des BL", 4)

        For Each CompteurLoop In ColBLs
            SBOTools.AddLog(operationName & " : Annulation des modifications du BL " & CompteurLoop.ToString, 5)
            CSClone = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDeliveryNotes)
            CSClone.GetByKey(CompteurLoop)
            ' Sets the delivery note's flag back to "N" and saves it; a non-zero result from
            ' Update means failure.
            CSClone.UserFields.Fields.Item("U_IXVINOR_MES").Value = "N"

            lerr = CSClone.Update()

            If lerr <> 0 Then
                SBOcomp.GetLastError(code, cmsg)
                SBOTools.SetStatusBarMessage("LocaOne : Impossible d'annuler les modification du BL! Err#" & code.ToString & ":" & cmsg, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                ' Rolls back and returns before MarkAsUndone, so the operation stays marked as not
                ' undone.
                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Exit Sub

            End If
            SBOTools.AddLog(operationName & " : Modification du BL " & CompteurLoop.ToString & " effectuée", 5)
        Next

        ' A missing or literal "NULL" previous tracking value is written as empty text.
        If AncienSuiviRen Is Nothing OrElse AncienSuiviRen.ToUpper() = "NULL" Then
            AncienSuiviRen = ""
        End If

        ' Clears the base contract's renewal link and restores its previous tracking value; Val
        ' converts BaseContractID, so non-numeric text gives ContractID=0.
        rl1.DoQuery("UPDATE OCTR SET U_IXVINOR_CTRREN='', U_IXVINOR_SUIVIREN='" & ObsaTix.Objets.StrClean(AncienSuiviRen) & "' WHERE ContractID=" & Val(BaseContractID).ToString())


        'Marquer l'annulation comme inversée
        MarkAsUndone()
        SBOTools.EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
        SBOTools.AddLog(operationName & " : Suppression des pièces jointes", 4)
        ' Runs after the commit, outside the transaction, so a failure here cannot roll back the
        ' undo.
        RemovePJ()

        SBOTools.AddLog(operationName & " : Fin", 3)
    End Sub


End Class
