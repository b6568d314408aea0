' Defines the cancellation of a service start-up requested from the entries of ColFEs, built on
' clsAnnulMiseEnServiceLD_generic. Its only added state is ColFEs, saved and restored under the
' key "ColFEs". DoAnnulation closes the quotation whose docEntry is DevisModele. It then runs the
' inherited delete and restore steps and MarkAsUndone inside a transaction, commits, and removes
' attachments.
Option Strict On
Option Explicit On
Imports System.Runtime.Serialization
Imports LorriNo.SBOTools
<Serializable()> _
Friend Class clsAnnulMiseEnServiceLD_FE
    Inherits clsAnnulMiseEnServiceLD_generic

    '************************************************************************************************************************
    '                                     Tout ce qui est relatif à la demande de mise en service depuis la /les FEs
    '************************************************************************************************************************
    Public ColFEs As New Collection

    '******************************************
    ' !!! Dans ce qui suit, il ne faut rien modifier des lignes ci dessous
    '******************************************

    Public Sub New()
        ' There is no explicit MyBase.New call; VB calls the parameterless base constructor
        ' implicitly before this line.
        TypeOperation = enTypeOperation.MiseEnServiceLD_FE
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)

        ' ColFEs is already a Collection when this runs, because field initializers execute right
        ' after MyBase.New. Any read failure is replaced by a generic exception.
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

    Public Overrides Sub DoAnnulation()
        Dim ProcName As String = "Annulation Mise en service LLD depuis FE"
        Dim oRset As SAPbobsCOM.Recordset
        oRset = DirectCast(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        AddLog(ProcName & " : Début", 3)
        ' Quotes in DevisModele are doubled. With no matching row, the close step is skipped and
        ' cancellation proceeds.
        oRset.DoQuery("select DocNum from OQUT where docEntry='" & Replace(DevisModele, "'", "''") & "'")
        If Not oRset.EoF Then
            frmDevis.CloseDevis(oRset.Fields.Item(0).Value.ToString)
        End If

        ' The deletion, restore and MarkAsUndone share one transaction, ended with wf_Commit.
        ' RemovePJ is called after it.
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

    ''' <summary>
    ''' Unlike the delivery-document variant, no source list is appended: {3, 8} gives "Mise en
    ''' service des contrats de location 3, 8". A single entry is read as ColNewCS(1), so the
    ''' collection cannot be empty.
    ''' </summary>
    Overrides Function ToString() As String
        Dim Out As String = "Mise en service "
        If ColNewCS.Count > 1 Then
            Out &= "des contrats de location "
            For Each I As Integer In ColNewCS
                Out &= I.ToString & ", "
            Next
            Out = Out.Substring(0, Out.Length - 2)
        Else
            Out &= "du contrat de location " & ColNewCS(1).ToString
        End If
        Return Out
    End Function
End Class
