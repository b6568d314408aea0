' Holds the cancellation classes for two service start-up operations,
' enTypeOperation.MiseEnServiceCE_CS and MiseEnServiceCE_FE. Both are built on an abstract base
' that forwards serialization to clsAnnulMiseEnService_generic and supplies the description text.
' Each concrete class adds one Collection, which GetObjectData writes and its deserialization
' constructor reads back under the same key. Both DoAnnulation methods first look up the quotation
' whose docEntry is DevisModele and pass its DocNum to frmDevis.CloseDevis. They then run the
' inherited deletion and restore steps inside one transaction, commit, and remove attachments
' afterwards.
Imports System.Runtime.Serialization
Imports LorriNo.SBOTools
<Serializable()> _
Public MustInherit Class clsAnnulMiseEnServiceCE_generic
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
    ''' Lists ColNewCS after "Mise en service". For {4, 9}, the loop yields "...d'entretien 4, 9, "
    ''' and Substring drops the final ", ". With one entry, ColNewCS(1) is used because Collection
    ''' indexes from 1, so an empty collection cannot be described.
    ''' </summary>
    Overrides Function ToString() As String
        Dim Out As String = "Mise en service "
        If ColNewCS.Count > 1 Then
            Out &= "des contrats d'entretien "
            For Each I As Integer In ColNewCS
                Out &= I.ToString & ", "
            Next
            Out = Out.Substring(0, Out.Length - 2)
        Else
            Out &= "du contrat d'entretien " & ColNewCS(1).ToString
        End If
        Return Out
    End Function
End Class

<Serializable()> _
Friend Class clsAnnulMiseEnServiceCE_CS
    Inherits clsAnnulMiseEnServiceCE_generic
    ''' <summary>
    ''' Serialized under the key "ColCSs". The name must stay identical in GetObjectData and in the
    ''' deserialization constructor.
    ''' </summary>
    Public ColCSs As New Collection
    '#235
    Public Sub New()
        TypeOperation = enTypeOperation.MiseEnServiceCE_CS
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)

        ' ColCSs.GetType works here because VB runs field initializers right after the MyBase.New
        ' call, so ColCSs is already a new Collection. Any failure is rethrown as a plain
        ' exception, without the original as inner exception.
        Try
            ColCSs = DirectCast(info.GetValue("ColCSs", ColCSs.GetType), Collection)
        Catch ex As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try

    End Sub

    Overloads Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
        Try
            info.AddValue("ColCSs", ColCSs)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub
    Public Overrides Sub DoAnnulation()
        Dim ProcName As String = "Annulation Mise en service de CS d'entretien depuis CS"
        Dim oRset As SAPbobsCOM.Recordset
        oRset = DirectCast(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        AddLog(ProcName & " : Début", 3)
        ' The key goes inside a quoted literal with its single quotes doubled, so a quote in
        ' DevisModele stays part of the value. When no row matches, no quotation is closed and
        ' cancellation carries on. This lookup runs before StartTransaction is called.
        oRset.DoQuery("select DocNum from OQUT where docEntry='" & Replace(DevisModele, "'", "''") & "'")
        If Not oRset.EoF Then
            frmDevis.CloseDevis(oRset.Fields.Item(0).Value.ToString)
        End If
        ' Deleting the created records, restoring the earlier ones and MarkAsUndone all sit
        ' between StartTransaction and the wf_Commit call. RemovePJ comes only after that commit.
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

<Serializable()> _
    Friend Class clsAnnulMiseEnServiceCE_FE
    Inherits clsAnnulMiseEnServiceCE_generic
    ''' <summary>
    ''' Serialized under the key "ColFEs" and read back with the same key.
    ''' </summary>
    Public ColFEs As New Collection

    Public Sub New()
        TypeOperation = enTypeOperation.MiseEnServiceCE_FE
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)

        ' As in clsAnnulMiseEnServiceCE_CS, the field initializer has already run, so
        ' ColFEs.GetType gives Collection. A missing or unreadable entry aborts deserialization
        ' with a generic exception.
        Try
            ColFEs = DirectCast(info.GetValue("ColFEs", ColFEs.GetType), Collection)
        Catch ex As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub

    Overloads Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
        Try
            info.AddValue("ColFEs", ColFEs)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    ''' <summary>
    ''' Same sequence as clsAnnulMiseEnServiceCE_CS.DoAnnulation: the quotation is closed first,
    ''' then the transactional deletion, restore and MarkAsUndone, then attachment removal. Only the
    ''' log label differs.
    ''' </summary>
    Public Overrides Sub DoAnnulation()
        Dim ProcName As String = "Annulation Mise en service de CS d'entretien depuis FE"
        Dim oRset As SAPbobsCOM.Recordset
        oRset = DirectCast(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        AddLog(ProcName & " : Début", 3)
        oRset.DoQuery("select DocNum from OQUT where docEntry='" & Replace(DevisModele, "'", "''") & "'")
        If Not oRset.EoF Then
            frmDevis.CloseDevis(oRset.Fields.Item(0).Value.ToString)
        End If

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
