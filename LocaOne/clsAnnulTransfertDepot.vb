' Undoes a depot transfer. Inside one SBO transaction it restores FE and CS through the base class
' and marks the operation undone, commits, and only then calls RemovePJ. Any failure is rethrown
' as ExceptionAnnulation.
Option Strict Off
Option Explicit On

<Serializable()> Public Class clsAnnulTransfertDepot

    Inherits clsAnnulation

    Sub New()
        ' Tags this instance with the Transfert_Depot operation type from the base class
        ' enumeration.
        TypeOperation = clsAnnulation.enTypeOperation.Transfert_Depot

    End Sub

    Overrides Sub DoAnnulation()
        Try

            LorriNo.SBOTools.AddLog("Annulation Transfert Dépot : Début", LorriNo.SBOTools.LogLevel.Information)
            LorriNo.SBOTools.StartTransaction()

            RestaureFEetCS("Annulation Transfert Dépot")
            MarkAsUndone()


            ' The commit comes before RemovePJ, so the restore and the undone mark stay in place
            ' even if RemovePJ throws afterwards.
            LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

			RemovePJ()

			LorriNo.SBOTools.AddLog("Annulation Transfert Dépot : Fin", LorriNo.SBOTools.LogLevel.Success)

        Catch ex As Exception
            ' The transaction is already committed if RemovePJ fails, so rollback
            ' runs only while one is still open; otherwise the operation is cancelled.
            If LorriNo.SBOTools.InTransaction Then
                LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation(ex.Message, False)
            End If
            ' The second argument is True here, when no transaction was still open. It is False on
            ' the path that rolled back.
            Throw New ExceptionAnnulation(ex.Message, True)
        End Try

    End Sub

    Overrides Function ToString() As String

    End Function

    ''' <summary>
    ''' This class adds no fields of its own, so serialization writes only the base class state.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

    ''' <summary>
    ''' Deserialization uses this constructor to rebuild the object from the base class data.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

End Class
