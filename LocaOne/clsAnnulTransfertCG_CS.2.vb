' Undoes a warranty contract transfer started from a contract. It runs the long-term transfer undo
' of clsAnnulTransfertLD_CS and then restores the contract's former start date. AncienneDate is
' added to the serialized state. The date step runs only when ContractID differs from
' NewContractID and AncienneDate is set.
Imports System.Runtime.Serialization

<Serializable()> _
Friend Class clsAnnulTransfertCG_CS
    Inherits clsAnnulTransfertLD_CS
    Implements ISerializable

    Public AncienneDate As Date

    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)

        info.AddValue("AncienneDate", AncienneDate)
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)

        Try
            ' A stream without "AncienneDate" leaves it at Nothing, the Date default, which
            ' DoAnnulation treats as no date to restore.
            AncienneDate = info.GetDateTime("AncienneDate")
        Catch ex As Exception
            AncienneDate = Nothing
        End Try
    End Sub

    Public Overrides Sub DoAnnulation()
        MyBase.DoAnnulation()

        If ContractID <> NewContractID And AncienneDate <> Nothing Then
            Dim oCS As SAPbobsCOM.ServiceContracts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

            If oCS.GetByKey(ContractID) Then
                Dim DureeContrat As Integer
                ' The base undo has put back the end date, so the length runs from AncienneDate to
                ' it, and the contract gets its former dates back.
                DureeContrat = DateDiff(DateInterval.Day, AncienneDate, oCS.EndDate)

                ' Worked example: if AncienneDate is 30 days before the contract's end date,
                ' DureeContrat is 30, StartDate becomes AncienneDate and EndDate is recomputed to
                ' that same end date. Every line then takes the header dates.
                oCS.StartDate = AncienneDate
                oCS.EndDate = DateAdd(DateInterval.Day, DureeContrat, oCS.StartDate)

                For iLigneCS As Integer = 0 To oCS.Lines.Count - 1
                    oCS.Lines.SetCurrentLine(iLigneCS)

                    oCS.Lines.StartDate = oCS.StartDate
                    oCS.Lines.EndDate = oCS.EndDate
                Next

                If oCS.Update() <> 0 Then
                    ' Raised after the base undo has completed. The message gives the dates that
                    ' could not be written: AncienneDate as the start, and AncienneDate plus
                    ' DureeContrat as the end.
                    Throw New ExceptionAnnulation("AnnulTransfertCG_CS : Le transfert a été annulé, néanmoins, les anciennes date du contrat n'ont pu être rétablies (début : " & Format(AncienneDate, "dd/MM/yyyy") & " ; Fin : " & Format(AncienneDate.AddDays(DureeContrat), "dd/MM/yyyy") & ")", True)
                End If
            End If
        End If
    End Sub

    Public Sub New()
        MyBase.New()

        TypeOperation = enTypeOperation.TransfertCG_CS
    End Sub

    Public Overrides Function ToString() As String
        ToString = "Transfert du contrat de garantie n°" & ContractID & " qui appratenais à " & Client

        If (Not NewContractID Is Nothing) AndAlso ContractID <> NewContractID Then
            ToString &= vbNewLine & "Attention : le contrat de garantie n°" & NewContractID & " sera supprimé, et la/les FE réintégré au contrat initial (n°" & ContractID & ") lors de l'annulation"
        End If
    End Function

End Class
