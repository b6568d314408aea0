' Undoes a lease renewal created from an FE document; it mirrors the delivery-note variant but has
' no per-note step. BaseContractID is serialized with the base state under a single key.
' DoAnnulation closes the template quote, then in one transaction removes the created contracts,
' restores earlier documents and resets the base contract's renewal fields before committing.
' Attachments are removed after the commit.
Imports System.Runtime.Serialization
Imports LorriNo
Imports ObsaTix
Imports SAPbobsCOM

<Serializable()> Class clsAnnulRenouvellementLD_FE
    Inherits clsAnnulMiseEnServiceLD_FE

    Sub New()
        TypeOperation = clsAnnulation.enTypeOperation.RenouvellementLD_FE
    End Sub
    ''' <summary>
    ''' Restores the base state, then BaseContractID; any failure becomes a generic exception, and
    ''' the original is lost.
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
    ''' Writes the same key the deserializing constructor expects.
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

        ' Several contracts are listed in full; a single one is read at index 1.
        If ColNewCS.Count > 1 Then
            chaine = chaine & "création des contrats de location "
            For Each i In ColNewCS
                chaine = chaine & i.ToString() & ", "
            Next
            ' Removes the final ", ", so contracts 7 and 8 end as "7, 8".
            chaine = chaine.Substring(0, chaine.Length - 2)
        Else
            chaine = chaine & "création du contrat de location " & ColNewCS(1).ToString
        End If

        Return chaine
    End Function

    Overrides Sub DoAnnulation()
        Dim CSClone As SAPbobsCOM.Documents
        Dim rl1 As Recordset
        Dim code, lerr As Integer
        Dim cmsg As String = ""
        Dim CompteurLoop As Integer
        Dim operationName As String = "Annulation Renouvellement LLD depuis FE"
        rl1 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        SBOTools.AddLog(operationName & " : Début", 3)

        rl1.DoQuery("select DocNum from OQUT where docEntry='" & Replace(CStr(DevisModele), "'", "''") & "'")
        If Not rl1.EoF Then
            frmDevis.CloseDevis(rl1.Fields.Item(0).Value.ToString())
        End If

        ' The deletions, restorations and contract update that follow are committed or lost
        ' together.
        SBOTools.StartTransaction()

        SupprimeCScréés(operationName)

        RestaureFEetCS(operationName)

        ' A missing or literal "NULL" previous tracking value is stored as empty text.
        If AncienSuiviRen Is Nothing OrElse AncienSuiviRen.ToUpper() = "NULL" Then
            AncienSuiviRen = ""
        End If

        ' Clears the renewal link and restores tracking; Val makes non-numeric IDs become 0.
        rl1.DoQuery("UPDATE OCTR SET U_IXVINOR_CTRREN='', U_IXVINOR_SUIVIREN='" & ObsaTix.Objets.StrClean(AncienSuiviRen) & "' WHERE ContractID=" & Val(BaseContractID).ToString())

        'Marquer l'annulation comme inversée
        MarkAsUndone()

        ' MarkAsUndone runs before this commit, inside the same transaction.
        SBOTools.EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

        SBOTools.AddLog(operationName & " : Suppression des pièces jointes", 4)
        ' Runs after the commit, so it is not covered by the transaction.
        RemovePJ()

        SBOTools.AddLog(operationName & " : Fin", 3)
    End Sub

End Class
