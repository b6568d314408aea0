' Undoes a warranty contract transfer started from an FE. The long-term transfer undo of
' clsAnnulTransfertLD_FE runs first, then the former contract is moved back to start on
' AncienneDate. AncienneDate travels with the serialized state and is Nothing when the stream
' lacks it, which skips the date step.
Imports System.Runtime.Serialization

<Serializable()> _
Friend Class clsAnnulTransfertCG_FE
    Inherits clsAnnulTransfertLD_FE
    Implements ISerializable

    Public AncienneDate As Date

    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)

        info.AddValue("AncienneDate", AncienneDate)
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)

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

        If AncienContractId <> NewContractId And AncienneDate <> Nothing Then
            Dim oCS As SAPbobsCOM.ServiceContracts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

            If oCS.GetByKey(AncienContractId) Then
                Dim DureeContrat As Integer
                ' Unlike the CS variant, the length is taken from the contract's current start and
                ' end dates, so the contract keeps its length and is shifted. For example, a
                ' 365-day contract ends 365 days after AncienneDate.
                DureeContrat = DateDiff(DateInterval.Day, oCS.StartDate, oCS.EndDate)

                oCS.StartDate = AncienneDate
                oCS.EndDate = DateAdd(DateInterval.Day, DureeContrat, oCS.StartDate)

                ' Each contract line is given the header's new start and end dates.
                For iLigneCS As Integer = 0 To oCS.Lines.Count - 1
                    oCS.Lines.SetCurrentLine(iLigneCS)

                    oCS.Lines.StartDate = oCS.StartDate
                    oCS.Lines.EndDate = oCS.EndDate
                Next

                If oCS.Update() <> 0 Then
                    ' Thrown after the base undo has run, with the intended start and end dates in
                    ' the message.
                    Throw New ExceptionAnnulation("AnnulTransfertCG_FE : Le transfert a été annulé, néanmoins, les anciennes date du contrat n'ont pu être rétablies (début : " & Format(AncienneDate, "dd/MM/yyyy") & " ; Fin : " & Format(AncienneDate.AddDays(DureeContrat), "dd/MM/yyyy") & ")", True)
                End If
            End If
        End If
    End Sub

    Public Overrides Function ToString() As String
        ToString = "Transfert de la FE n°" & IdFE & " qui appratenais à " & Client

        ' The warning is added only when a new contract exists and it differs from
        ' AncienContractId.
        If (Not NewContractId Is Nothing) AndAlso AncienContractId <> NewContractId Then
            ToString &= vbNewLine & "Attention : le contrat de garantie n°" & NewContractId & " sera supprimé, et la FE réintégré au contrat initial (n°" & AncienContractId & ") lors de l'annulation"
        End If
    End Function
End Class
