' Undoes the commissioning of maintenance contracts, started either from a contract
' (clsAnnulMiseEnServiceCE_CS) or from an FE (clsAnnulMiseEnServiceCE_FE). The abstract generic
' class supplies the description built from ColNewCS. Each concrete class sets its TypeOperation,
' carries one extra Collection through serialization and runs the same undo sequence. That
' sequence first closes the model quote found from DevisModele. Then, in one transaction, it
' deletes the created contracts, restores the FE and contracts, marks the operation undone and
' commits, and finally it removes the attachments.
Imports System.Runtime.Serialization
Imports LorriNo

<Serializable()> _
Public MustInherit Class clsAnnulMiseEnServiceCE_generic
    Inherits clsAnnulMiseEnService_generic
    Implements ISerializable

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Several contracts are listed with ", " between them and the last separator trimmed. A single
    ''' contract gives "Mise en service du contrat d'entretien " followed by ColNewCS(1).
    ''' </summary>
    Public Overrides Function ToString() As String
        ToString = "Mise en service "

        'Est -ce qu'on parle de plusieurs CS ou d'un seul ?
        If ColNewCS.Count > 1 Then
            ToString &= "des contrats d'entretien "
            For Each CS As Integer In ColNewCS
                ToString &= CS.ToString & ", "
            Next
            ToString = ToString.Substring(0, ToString.Length - 2)
        Else
            ToString &= "du contrat d'entretien " & ColNewCS(1).ToString
        End If
    End Function
End Class

<Serializable()> _
Friend Class clsAnnulMiseEnServiceCE_CS
    Inherits clsAnnulMiseEnServiceCE_generic
    Implements ISerializable

    ''' <summary>
    ''' Round-tripped under the key "ColCSs" by GetObjectData and the serialization constructor.
    ''' </summary>
    Public ColCSs As New Collection

    Public Sub New()
        MyBase.New()

        TypeOperation = enTypeOperation.MiseEnServiceCE_CS
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)

        Try
            ' In VB the field initializer has already run after MyBase.New, so ColCSs.GetType
            ' returns the Collection type. Any failure while reading, such as a missing key, is
            ' raised as a new exception with a fixed message.
            ColCSs = info.GetValue("ColCSs", ColCSs.GetType)
        Catch ex As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)

        Try
            info.AddValue("ColCSs", ColCSs)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    Public Overrides Sub DoAnnulation()
        Dim faction As String = "Annulation Mise en service de CS d'entretien depuis CS"
        Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        SBOTools.addlog(faction & " : Début", Niv_Enum.AnnulationTrace)

        ' DevisModele is matched against the quotation's DocEntry, and the DocNum read back is
        ' what CloseDevis receives. When no row matches, nothing is closed. This step runs before
        ' StartTransaction.
        oRS.DoQuery("select DocNum from OQUT where docEntry='" & DevisModele & "'")
        If Not oRS.EoF Then
            frmDevis.CloseDevis(oRS.Fields.Item(0).Value.ToString)
        End If

        SBOTools.StartTransaction()

        ' Deleting the created contracts comes before RestaureFEetCS, and both run inside the
        ' transaction, so the commit below applies them together.
        SupprimeCScréés(faction)
        RestaureFEetCS(faction)

        MarkAsUndone()

        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, Niv_Enum.AnnulationTrace, False, "Opération annulée")

        SBOTools.addlog(faction & " : Suppression des pièces jointes", Niv_Enum.AnnulationSousTrace)
        ' Attachments are removed only after the commit, outside the transaction.
        RemovePJ()

        SBOTools.addlog(faction & " : Fin", Niv_Enum.AnnulationTrace)
    End Sub
End Class

<Serializable()> _
Friend Class clsAnnulMiseEnServiceCE_FE
    Inherits clsAnnulMiseEnServiceCE_generic
    Implements ISerializable

    ''' <summary>
    ''' Round-tripped under the key "ColFEs" in the same way as ColCSs in the CS variant, with the
    ''' same fixed-message exceptions on failure.
    ''' </summary>
    Public ColFEs As New Collection

    Public Sub New()
        MyBase.New()

        TypeOperation = enTypeOperation.MiseEnServiceCE_FE
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)

        Try
            ColFEs = info.GetValue("ColFEs", ColFEs.GetType)
        Catch ex As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)

        Try
            info.AddValue("ColFEs", ColFEs)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    Public Overrides Sub DoAnnulation()
        Dim faction As String = "Annulation Mise en service de CS d'entretien depuis FE"
        Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        SBOTools.addlog(faction & " : Début", Niv_Enum.AnnulationTrace)

        oRS.DoQuery("select DocNum from OQUT where docEntry='" & DevisModele & "'")
        If Not oRS.EoF Then
            frmDevis.CloseDevis(oRS.Fields.Item(0).Value.ToString)
        End If

        SBOTools.StartTransaction()

        SupprimeCScréés(faction)
        RestaureFEetCS(faction)

        MarkAsUndone()

        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, Niv_Enum.AnnulationTrace, False, "Opération annulée")

        SBOTools.addlog(faction & " : Suppression des pièces jointes", Niv_Enum.AnnulationSousTrace)
        RemovePJ()

        SBOTools.addlog(faction & " : Fin", Niv_Enum.AnnulationTrace)
    End Sub
End Class
