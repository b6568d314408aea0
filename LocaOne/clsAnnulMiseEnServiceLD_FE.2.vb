' Undoes the commissioning of long-term rental contracts started from an FE. The undo closes the
' model quote found from DevisModele. Then, in one transaction, it deletes the created contracts,
' restores the FE and contracts, marks the operation undone and commits, and it removes the
' attachments after the commit. ColFEs is private and is only carried through serialization under
' the key "ColFEs".
Imports System.Runtime.Serialization
Imports LorriNo

<Serializable()> _
Friend Class clsAnnulMiseEnServiceLD_FE
    Inherits clsAnnulMiseEnServiceLD_generic
    Implements ISerializable

    Private ColFEs As New Collection

    Public Sub New()
        MyBase.New()

        TypeOperation = enTypeOperation.MiseEnServiceLD_FE
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)

        Try
            ' ColFEs.GetType works here because the field initializer ran after MyBase.New. A read
            ' failure becomes an exception with a fixed message.
            ColFEs = info.GetValue("ColFEs", ColFEs.GetType)
        Catch ex As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)

        Try
            info.AddValue("ColFEs", ColFEs)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    Public Overrides Sub DoAnnulation()
        Dim faction As String = "Annulation Mise en service LLD depuis FE"
        Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        SBOTools.addlog(faction & " : Début", Niv_Enum.AnnulationTrace)

        ' The quote is closed before StartTransaction. When no row matches DevisModele, this step
        ' is skipped.
        oRS.DoQuery("select DocNum from OQUT where docEntry='" & DevisModele & "'")
        If Not oRS.EoF Then
            frmDevis.CloseDevis(oRS.Fields.Item(0).Value.ToString)
        End If

        SBOTools.StartTransaction()

        SupprimeCScréés(faction)
        RestaureFEetCS(faction)

        MarkAsUndone()

        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, Niv_Enum.AnnulationTrace, False, "Opération annulée")

        SBOTools.addlog(faction & " : Suppression des pièces jointes", Niv_Enum.AnnulationSousTrace)
        RemovePJ()

        SBOTools.addlog(faction & " : Fin", Niv_Enum.AnnulationTrace)
    End Sub

    ''' <summary>
    ''' Contract numbers are joined with ", " and the trailing separator removed, so {7, 9} yields
    ''' "Mise en service des contrats de location 7, 9". Unlike the BL variant, no source documents
    ''' are appended.
    ''' </summary>
    Public Overrides Function ToString() As String
        ToString = "Mise en service "

        'Est -ce qu'on parle de plusieurs CS ou d'un seul ?
        If ColNewCS.Count > 1 Then
            ToString &= "des contrats de location "
            For Each CS As Integer In ColNewCS
                ToString &= CS.ToString & ", "
            Next
            ToString = ToString.Substring(0, ToString.Length - 2)
        Else
            ToString &= "du contrat de location " & ColNewCS(1).ToString
        End If
    End Function
End Class
