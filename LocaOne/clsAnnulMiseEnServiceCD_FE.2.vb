' Undoes the commissioning of short-term rental contracts started from an FE, and builds the text
' shown for that operation. The abstract generic class passes serialization straight through to
' clsAnnulMiseEnService_generic and builds the description from ColNewCS.
' clsAnnulMiseEnServiceCD_FE tags itself with MiseEnServiceCD and runs the undo. Inside one
' transaction, the undo deletes the created contracts, restores the FE and contracts, marks the
' operation undone and commits. Attachments are removed only after that commit.
Imports System.Runtime.Serialization
Imports LorriNo

<Serializable()> _
Public MustInherit Class clsAnnulMiseEnServiceCD_generic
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
    ''' With several contracts, the numbers are joined with ", " and the trailing separator is cut
    ''' off, so {12, 15} gives "Mise en service des contrats de location ponctuelle 12, 15".
    ''' </summary>
    Public Overrides Function ToString() As String
        ToString = "Mise en service "

        'Est -ce qu'on parle de plusieurs CS ou d'un seul ?
        If ColNewCS.Count > 1 Then
            ToString &= "des contrats de location ponctuelle "
            For Each CS As Integer In ColNewCS
                ToString &= CS.ToString & ", "
            Next
            ToString = ToString.Substring(0, ToString.Length - 2)
        Else
            ToString &= "du contrat de location ponctuelle " & ColNewCS(1).ToString
        End If
    End Function
End Class

<Serializable()> _
Friend Class clsAnnulMiseEnServiceCD_FE
    Inherits clsAnnulMiseEnServiceCD_generic
    Implements ISerializable

    Public Sub New()
        MyBase.New()

        TypeOperation = enTypeOperation.MiseEnServiceCD
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

    Public Overrides Sub DoAnnulation()
        Dim faction As String = "Annulation Mise en service LCD depuis FE"
        SBOTools.addlog(faction & " : Début", Niv_Enum.AnnulationTrace)

        SBOTools.StartTransaction()

        SupprimeCScréés(faction)
        RestaureFEetCS(faction)

        MarkAsUndone()

        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, Niv_Enum.AnnulationTrace, False, "Opération annulée")

        ' Attachments are removed after the commit and outside the transaction, so they stay in
        ' place until the restored data has been committed.
        SBOTools.addlog(faction & " : Suppression des pièces jointes", Niv_Enum.AnnulationSousTrace)
        RemovePJ()

        SBOTools.addlog(faction & " : Fin", Niv_Enum.AnnulationTrace)
    End Sub
End Class
