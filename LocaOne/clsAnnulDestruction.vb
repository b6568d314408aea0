Imports LorriNo

''' <summary>
''' Undoes an equipment destruction. RestaureFEetCS restores and the operation is marked undone
''' inside one transaction, then the attachments are removed.
''' </summary>
<System.Serializable()> Friend Class clsAnnulDestruction
    Inherits clsAnnulation
    Implements System.Runtime.Serialization.ISerializable

    Public IdFE As Integer

    Public Sub New()
        MyBase.New()
        Me.TypeOperation = enTypeOperation.Destruction
    End Sub

    Public Overrides Sub DoAnnulation()

        Try

            SBOTools.AddLog("Annulation Destruction : Début", 3)

            SBOTools.StartTransaction()

            RestaureFEetCS("Annulation Destruction")
            MarkAsUndone()

            ' The commit comes before RemovePJ, so a failure there cannot roll back the restore.
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

            'On supprime le ou les PJ
            RemovePJ()

            SBOTools.AddLog("Annulation Destruction : Fin", 4)


        Catch ex As Exception
            If SBOTools.InTransaction Then
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
            ' Rolls back first if a transaction is still open, then rethrows only the message.
            Throw New ExceptionAnnulation(ex.Message, False)
        End Try

    End Sub


    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

        Try

            MyBase.GetObjectData(info, context)

            info.AddValue("IdFE", Me.IdFE)

        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try


    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)

        Try

            Me.IdFE = info.GetInt32("IdFE")

        Catch ex As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try

    End Sub

    Public Overrides Function ToString() As String

    End Function

End Class
