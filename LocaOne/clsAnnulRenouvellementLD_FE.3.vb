' Undoes a long-term lease renewal that was built from pickup requests, following the same
' sequence as the delivery-note variant but leaving delivery notes untouched. DoAnnulation closes
' the model quotation found through DevisModele, then opens a transaction. Inside it, the created
' contracts are removed, the pickup requests are restored, and the base contract's renewal link is
' cleared with its previous follow-up value restored. The operation is then marked undone and
' committed, and the attachments are removed afterwards. BaseContractID and AncienSuiviRen are
' serialized alongside the base class state.
#Region "Imports"
Imports System.Data.SqlClient
Imports ObsaTix
Imports LorriNo
#End Region

<Serializable()> _
Friend Class clsAnnulRenouvellementLD_FE
    Inherits clsAnnulMiseEnServiceLD_FE
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' ContractID in OCTR of the renewed contract, used without quotes in the update.
    ''' </summary>
    Public BaseContractID As String
    ''' <summary>
    ''' Previous follow-up value of the base contract; a Nothing or "NULL" value is written back as
    ''' "".
    ''' </summary>
    Public AncienSuiviRen As String

    Public Sub New()
        MyBase.New()
        ' Marks this object as a renewal from pickup requests.
        Me.TypeOperation = enTypeOperation.RenouvellementLD_FE
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        ' Chaque propriété doit est désérialiser distinctement, par convention ordre de déclaration
        Try
            ' BaseContractID and AncienSuiviRen are read back under the same keys that GetObjectData writes.
            Me.BaseContractID = info.GetString("BaseContractID")
            ' The entries are scanned instead of calling GetString, so an absent "AncienSuiviRen"
            ' key leaves the field Nothing without raising an exception.
            For Each entry As System.Runtime.Serialization.SerializationEntry In info
                If entry.Name = "AncienSuiviRen" Then Me.AncienSuiviRen = CStr(entry.Value)
            Next
        Catch ex As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try

    End Sub

    Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

        MyBase.GetObjectData(info, context)
        'Chaque propriété doit être sérialisée distincement, par convention ordre de déclaration et nom des propriétés :

        Try
            info.AddValue("BaseContractID", Me.BaseContractID)
            info.AddValue("AncienSuiviRen", Me.AncienSuiviRen)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try

    End Sub

    Public Overrides Function ToString() As String
        Dim tmpMsg As String = "Renouvellement du contrat " & Me.BaseContractID & " : "

        ' Only the created contracts are listed; unlike the delivery-note variant, no source
        ' document is appended.
        If Me.ColNewCS.Count > 1 Then
            tmpMsg &= "création des contrats de location "
            For Each NewCS As Integer In Me.ColNewCS
                tmpMsg &= NewCS.ToString & ", "
            Next
            tmpMsg = tmpMsg.Substring(0, tmpMsg.Length - 2)
        Else
            tmpMsg &= "création du contrat de location " & Me.ColNewCS.Item(1).ToString
        End If

        Return tmpMsg
    End Function

    Public Overrides Sub DoAnnulation()
        Dim strLogDebut As String = "Annulation Renouvellement LLD depuis FE"
        Dim rstTmp As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        'Log début
        SBOTools.AddLog(strLogDebut & " : Début", 3)

        'suppression du devis modèle
        rstTmp.DoQuery("select DocNum from OQUT where docEntry='" & Me.DevisModele & "'")
        If Not rstTmp.EoF Then
            frmDevis.CloseDevis(rstTmp.Fields.Item(0).Value.ToString)
        End If

        ' This method has no rollback path of its own; its changes are committed together below.
        SBOTools.StartTransaction()

        'suppression des CS créés
        SupprimeCScréés(strLogDebut)

        'Restaure les demandes d'enlèvements20090623
        RestaureFEetCS(strLogDebut)

        ' mise à jour du contrat initial
        If AncienSuiviRen Is Nothing OrElse AncienSuiviRen.ToUpper = "NULL" Then AncienSuiviRen = ""
        ' Empties U_MG2S_CTRREN and restores U_MG2S_SUIVIREN on the base contract.
        rstTmp.DoQuery("UPDATE OCTR SET U_MG2S_CTRREN='', U_MG2S_SUIVIREN='" & Objets.StrClean(Me.AncienSuiviRen) & "' WHERE ContractID=" & Me.BaseContractID.ToString)

        MarkAsUndone()

        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

        SBOTools.AddLog(strLogDebut & " : Suppression des pièces jointes", 4)
        ' Attachment removal happens after the commit, outside the transaction.
        RemovePJ()
        SBOTools.AddLog(strLogDebut & " : Fin", 3)
    End Sub

End Class
