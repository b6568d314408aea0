' Undoes a long-term lease renewal that was built from delivery notes. DoAnnulation first closes
' the model quotation found through DevisModele, then opens a transaction. Inside it, the
' inherited routines remove the created contracts and restore the pickup requests, each delivery
' note in ColBLs gets U_MG2S_MES set back to "N", and the renewal link on the base contract is
' cleared. The operation is then marked undone and the transaction is committed, after which the
' attachments are removed. The two extra fields travel through ISerializable alongside the base
' class state.
#Region "Imports"

Imports System.Data.SqlClient
Imports ObsaTix
Imports LorriNo
#End Region

<Serializable()> _
Friend Class clsAnnulRenouvellementLD_BL
    Inherits clsAnnulMiseEnServiceLD_BL
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' ContractID of the renewed contract in OCTR; it is put into the WHERE clause without quotes,
    ''' so it must hold numeric text.
    ''' </summary>
    Public BaseContractID As String
    ''' <summary>
    ''' Follow-up value the base contract had before the renewal; it is written back to
    ''' U_MG2S_SUIVIREN on cancellation.
    ''' </summary>
    Public AncienSuiviRen As String

    Public Sub New()
        MyBase.New()
        ' The operation type is overridden so that this object identifies as a renewal from
        ' delivery notes rather than a plain activation.
        Me.TypeOperation = enTypeOperation.RenouvellementLD_BL
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        ' Chaque propriété doit est désérialiser distinctement, par convention ordre de déclaration
        Try
            ' BaseContractID and AncienSuiviRen are read back, under the same keys that GetObjectData writes.
            Me.BaseContractID = info.GetString("BaseContractID")
            ' A missing "AncienSuiviRen" entry raises SerializationException, which is swallowed
            ' here, so such data still loads with the field left as Nothing.
            Try
                Me.AncienSuiviRen = info.GetString("AncienSuiviRen")
            Catch exSuivi As System.Runtime.Serialization.SerializationException
            End Try
        Catch ex As Exception
            ' Any other failure, including a missing BaseContractID, becomes this generic
            ' exception and the original detail is lost.
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub

    Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        'Chaque propriété doit être sérialisée distincement, par convention ordre de déclaration et nom des propriétés :
        MyBase.GetObjectData(info, context)
        Try
            info.AddValue("BaseContractID", Me.BaseContractID)
            info.AddValue("AncienSuiviRen", Me.AncienSuiviRen)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    Public Overrides Function ToString() As String
        Dim tmpMsg As String = "Renouvellement du contrat " & Me.BaseContractID & " : "

        ' With several contracts the numbers are joined by ", ", e.g. 12 and 15 give "création des
        ' contrats de location 12, 15".
        If Me.ColNewCS.Count > 1 Then
            tmpMsg &= "création des contrats de location "
            For Each NewCS As Integer In Me.ColNewCS
                tmpMsg &= NewCS.ToString & ", "
            Next
            ' Drops the trailing ", " left by the loop.
            tmpMsg = tmpMsg.Substring(0, tmpMsg.Length - 2)
        Else
            tmpMsg &= "création du contrat de location " & Me.ColNewCS.Item(1).ToString
        End If
        tmpMsg &= " depuis "
        If Me.ColBLs.Count > 1 Then
            tmpMsg &= "les BLs "
            For Each BL As Integer In Me.ColBLs
                tmpMsg &= BL.ToString & ", "
            Next
            tmpMsg = tmpMsg.Substring(0, tmpMsg.Length - 2)
        Else
            tmpMsg &= "le BL " & Me.ColBLs.Item(1).ToString
        End If
        Return tmpMsg
    End Function

    Public Overrides Sub DoAnnulation()
        Dim strLogDebut As String = "Annulation Renouvellement LLD depuis BL"
        Dim BL, res, ErrCode As Integer, ErrMsg As String = ""
        Dim Doc As SAPbobsCOM.Documents
        Dim rstTmp As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        'Log début
        SBOTools.AddLog(strLogDebut & " : Début", 3)

        'suppression du devis modèle
        rstTmp.DoQuery("select DocNum from OQUT where docEntry='" & Me.DevisModele & "'")
        ' The quotation is closed before the transaction starts, so a later rollback does not
        ' reopen it.
        If Not rstTmp.EoF Then
            frmDevis.CloseDevis(rstTmp.Fields.Item(0).Value.ToString)
        End If

        ' Everything from here to the commit is one transaction; an early exit rolls back the
        ' contract removals and restorations as well.
        SBOTools.StartTransaction()

        'suppression des CS créés
        SupprimeCScréés(strLogDebut)

        'Restaure les demandes d'enlèvements20090623
        RestaureFEetCS(strLogDebut)

        'restaurer contrats des BLs
        SBOTools.AddLog(strLogDebut & " : Annulation des modifications des BL", 4)
        For Each BL In Me.ColBLs
            SBOTools.AddLog(strLogDebut & " : Annulation des modifications du BL " & BL.ToString, 5)
            Doc = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDeliveryNotes)
            Doc.GetByKey(BL)

            'MES = N
            Doc.UserFields.Fields.Item("U_MG2S_MES").Value = "N"

            ' Update returns 0 on success. On the first failure the error is shown, the whole
            ' transaction is rolled back and the remaining steps are skipped.
            res = Doc.Update
            If res <> 0 Then
                SBOcomp.GetLastError(ErrCode, ErrMsg)
                SBOTools.SetStatusBarMessage("LocaOne : Impossible d'annuler les modification du BL! Err#" & ErrCode.ToString & ":" & ErrMsg, CType(5, SAPbouiCOM.BoMessageTime), True)
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Exit Sub
            End If
            SBOTools.AddLog(strLogDebut & " : Modification du BL " & BL.ToString & " effectuée", 5)
        Next

        ' mise à jour du contrat initial
        If AncienSuiviRen Is Nothing OrElse AncienSuiviRen.ToUpper = "NULL" Then AncienSuiviRen = ""

        ' Clears the renewal link and restores the previous follow-up value, which StrClean
        ' processes first; a Nothing or "NULL" value has already become "".
        rstTmp.DoQuery("UPDATE OCTR SET U_MG2S_CTRREN='', U_MG2S_SUIVIREN='" & Objets.StrClean(Me.AncienSuiviRen) & "' WHERE ContractID=" & Me.BaseContractID.ToString)

        ' Runs inside the transaction, so the undone mark is committed together with the data
        ' changes.
        MarkAsUndone()

        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

        SBOTools.AddLog(strLogDebut & " : Suppression des pièces jointes", 4)
        ' Runs after the commit and outside the transaction.
        RemovePJ()
        SBOTools.AddLog(strLogDebut & " : Fin", 3)
    End Sub

End Class
