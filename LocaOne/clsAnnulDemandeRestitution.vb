' Undoes a return request on customer equipment cards: inside one transaction each card key in
' ColFE gets its return flag set to N and its return date and details cleared, then the operation
' is marked undone and committed, and its attachments are removed. Any failure rolls back a
' transaction still open and resurfaces as ExceptionAnnulation.
Imports LorriNo

<System.Serializable()> Friend Class clsAnnulDemandeRestitution
    Inherits clsAnnulation
    Implements System.Runtime.Serialization.ISerializable

    Public Sub New()
        MyBase.New()
        Me.TypeOperation = enTypeOperation.DemandeRestitution
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Try
            MyBase.GetObjectData(info, context)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    ''' <summary>
    ''' Reads no fields of its own; all state comes from the base class.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        Try

        Catch ex As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub

    Public Overrides Sub DoAnnulation()
        Try


            SBOTools.AddLog("Annulation Demande Restitution : Début", 3)

            SBOTools.StartTransaction()

            Dim x As Integer
            Dim ItemKey As String
            Dim Mat As SAPbobsCOM.CustomerEquipmentCards


            ' ColFE is indexed from 1; each key must parse as an integer, and keys with no
            ' matching card are skipped without error.
            For x = 1 To ColFE.Count
                ItemKey = ColFE(x)
                Mat = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
                If Mat.GetByKey(CInt(ItemKey)) Then

                    Mat.UserFields.Fields.Item("U_IXVINOR_DmdRestitu").Value = "N"
                    Mat.UserFields.Fields.Item("U_IXVINOR_RestDate").Value = ""
                    Mat.UserFields.Fields.Item("U_IXVINOR_RestInfos").Value = ""
                    ' On a failed update the card is released before throwing, because the release
                    ' after the If is skipped; the catch then rolls back the changes already made
                    ' to earlier cards.
                    If Mat.Update() <> 0 Then
                        Dim sErr As String = SBOcomp.GetLastErrorDescription()
                        Runtime.InteropServices.Marshal.ReleaseComObject(Mat)
                        Throw New Exception(sErr)
                    End If
                End If
                Runtime.InteropServices.Marshal.ReleaseComObject(Mat)
            Next


            MarkAsUndone()
            ' The commit comes before RemovePJ, so the card updates are already saved when it
            ' runs.
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

            'On supprime le ou les PJ
            RemovePJ()

            SBOTools.AddLog("Annulation Demande Restitution : Fin", 4)

        Catch ex As Exception
            ' A failure after the commit, such as in RemovePJ, also lands here; the check limits
            ' the rollback to a transaction that is still open.
            If SBOTools.InTransaction Then
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
            Throw New ExceptionAnnulation(ex.Message, False)
        End Try


    End Sub

    Public Overrides Function ToString() As String


    End Function

End Class
