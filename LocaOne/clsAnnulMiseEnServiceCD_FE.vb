' Provides the cancellation class for a service start-up recorded as
' enTypeOperation.MiseEnServiceCD, plus an abstract base that only forwards construction and
' serialization to clsAnnulMiseEnService_generic and supplies the description text. The concrete
' class adds no serialized field of its own, so its saved state is exactly the base's. Cancelling
' is a fixed sequence of inherited steps run between StartTransaction and a commit, and
' attachments are removed last.
Option Strict On
Option Explicit On
Imports System.Runtime.Serialization
Imports LorriNo.SBOTools
<Serializable()> _
Public MustInherit Class clsAnnulMiseEnServiceCD_generic
    Inherits clsAnnulMiseEnService_generic

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Builds a French label from ColNewCS. With two or more entries, each is appended followed by
    ''' ", " and Substring cuts the last two characters, so {12, 15} gives "Mise en service des
    ''' contrats de location ponctuelle 12, 15". Otherwise ColNewCS(1) is read, because a Collection
    ''' indexes from 1, so the collection must hold at least one entry.
    ''' </summary>
    Overrides Function ToString() As String
        Dim Out As String = "Mise en service "
        If ColNewCS.Count > 1 Then
            Out &= "des contrats de location ponctuelle "
            For Each I As Integer In ColNewCS
                Out &= I.ToString & ", "
            Next
            Out = Out.Substring(0, Out.Length - 2)
        Else
            Out &= "du contrat de location ponctuelle " & ColNewCS(1).ToString
        End If

        Return Out
    End Function
End Class

<Serializable()> _
Friend Class clsAnnulMiseEnServiceCD_FE
    Inherits clsAnnulMiseEnServiceCD_generic
    Public Sub New()
        TypeOperation = enTypeOperation.MiseEnServiceCD
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

    Public Overrides Sub DoAnnulation()
        Dim ProcName As String = "Annulation Mise en service LCD depuis FE"
        AddLog(ProcName & " : Début", 3)

        ' Deleting the created records, restoring the earlier ones and MarkAsUndone all sit
        ' between StartTransaction and the wf_Commit call. RemovePJ is called only after that
        ' commit.
        StartTransaction()

        '************************************************************************************************************************
        '                                       On supprime les CS qui ont déjà été créés pour le BL en bibliothèque
        '************************************************************************************************************************
        SupprimeCScréés(ProcName)

        RestaureFEetCS(ProcName)
        '************************************************************************************************************************
        '                                                       Réouverture du document
        '************************************************************************************************************************

        MarkAsUndone()

        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
        AddLog(ProcName & " : Suppression des pièces jointes", 4)
        RemovePJ()
        AddLog(ProcName & " : Fin", 3)
    End Sub

End Class
