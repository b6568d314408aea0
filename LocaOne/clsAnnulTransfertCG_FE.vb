' Extends the cancellation of a transfer from clsAnnulTransfertLD_FE with a saved date,
' AncienneDate, so the earlier contract can get back its former start. GetObjectData writes the
' date and the deserialization constructor reads it back. DoAnnulation lets the base class undo
' the transfer first. It then shifts contract AncienContractId to start at AncienneDate while
' keeping its length.
Option Strict On
Option Explicit On
Imports SAPbobsCOM
Imports System.Runtime.Serialization
<Serializable()> _
Friend Class clsAnnulTransfertCG_FE
    Inherits clsAnnulTransfertLD_FE
    Overloads Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("AncienneDate", AncienneDate)
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        ' A stream without "AncienneDate", or with an unreadable value, leaves AncienneDate at
        ' Nothing, which makes DoAnnulation skip the date restore.
        Try
            AncienneDate = info.GetDateTime("AncienneDate")
        Catch ex As Exception
            AncienneDate = Nothing
        End Try
    End Sub

    Public Sub New()
        MyBase.New()
        TypeOperation = enTypeOperation.TransfertCG_FE
    End Sub

    Public Overrides Sub DoAnnulation()
        MyBase.DoAnnulation()
        ' The date restore runs only when the new contract differs from AncienContractId and a
        ' date was saved. Example: a contract lasting 30 days gets StartDate = AncienneDate and
        ' EndDate = AncienneDate + 30 days, and every line receives the same two dates. If
        ' GetByKey finds no contract, nothing is changed and no error is raised.
        If AncienContractId <> NewContractId And AncienneDate <> Nothing Then
            Dim oSC As SAPbobsCOM.ServiceContracts
            oSC = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts), _
            ServiceContracts)
            If oSC.GetByKey(CInt(AncienContractId)) Then
                Dim NbrJourDur As Integer
                NbrJourDur = CType(DateDiff(DateInterval.Day, oSC.StartDate, oSC.EndDate), Integer)
                oSC.StartDate = AncienneDate
                oSC.EndDate = DateAdd(DateInterval.Day, NbrJourDur, oSC.StartDate)
                For x As Integer = 0 To oSC.Lines.Count - 1
                    oSC.Lines.SetCurrentLine(x)
                    oSC.Lines.StartDate = oSC.StartDate
                    oSC.Lines.EndDate = oSC.EndDate
                Next
                ' A failed Update raises ExceptionAnnulation after the base undo has already run.
                ' The message quotes the dates that could not be written.
                If oSC.Update <> 0 Then
                    Throw New ExceptionAnnulation("AnnulTransfertCG_FE : Le transfert a été annulé, néanmoins, les anciennes date du contrat n'ont pu être rétablies (début : " & Format(AncienneDate, "dd/MM/yyyy") & " ; Fin : " & Format(AncienneDate.AddDays(NbrJourDur), "dd/MM/yyyy") & ")", True)
                End If
            End If
        End If
    End Sub

    Public Overrides Function ToString() As String
        Dim Out As String
        Out = "Transfert de la FE n°" & IdFE & " qui appratenais à " & Client
        ' The warning line is added only when NewContractId is set and differs from
        ' AncienContractId, the same contract test DoAnnulation applies.
        If Not (NewContractId Is Nothing) AndAlso AncienContractId <> NewContractId Then
            Out &= vbNewLine & "Attention : le contrat de garantie n°" & NewContractId & " sera supprimé, et la FE réintégré au contrat initial (n°" & AncienContractId & ") lors de l'annulation"
        End If
        Return Out
    End Function
End Class
