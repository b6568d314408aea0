' Undoes the commissioning of long-term rental contracts started from delivery notes (BL). The
' abstract generic class is only a serialization pass-through to clsAnnulMiseEnService_generic,
' and clsAnnulMiseEnServiceLD_BL adds ColBLs to the serialized state. Its undo closes the model
' quote, then in a single transaction deletes the created contracts, restores the FE and
' contracts, resets each delivery note's flag, marks the operation undone and commits. Attachments
' are removed afterwards. The first delivery note that fails to update rolls the transaction back
' and stops the undo.
Imports System.Runtime.Serialization
Imports LorriNo

<Serializable()> _
Public MustInherit Class clsAnnulMiseEnServiceLD_generic
    Inherits clsAnnulMiseEnService_generic
    Implements ISerializable


    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub
End Class

<Serializable()> _
Friend Class clsAnnulMiseEnServiceLD_BL
    Inherits clsAnnulMiseEnServiceLD_generic
    Implements ISerializable

    ''' <summary>
    ''' Keys of the delivery notes whose U_IXVINOR_MES flag was set. On undo, each one is set back
    ''' to "N".
    ''' </summary>
    Public ColBLs As New Collection

    Public Sub New()
        MyBase.New()

        TypeOperation = enTypeOperation.MiseEnServiceLD_BL
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)

        Try
            ' Because the field initializer has run after MyBase.New, ColBLs.GetType gives the
            ' Collection type to read back.
            ColBLs = info.GetValue("ColBLs", ColBLs.GetType)
        Catch ex As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)

        Try
            info.AddValue("ColBLs", ColBLs)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    Public Overrides Sub DoAnnulation()
        Dim faction As String = "Annulation Mise en service LLD depuis BL"
        Dim BL As Integer
        Dim lret As Integer
        Dim ID As Integer
        Dim serr As String = ""
        Dim oBL As SAPbobsCOM.Documents
        Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        SBOTools.addlog(faction & " : Début", Niv_Enum.AnnulationTrace)

        oRS.DoQuery("select DocNum from OQUT where docEntry='" & DevisModele & "'")
        If Not oRS.EoF Then
            frmDevis.CloseDevis(oRS.Fields.Item(0).Value.ToString)
        End If

        SBOTools.StartTransaction()

        SupprimeCScréés(faction)
        RestaureFEetCS(faction)

        'remettre les BLs comme avant
        SBOTools.addlog(faction & " : Annulation des modifications des BL", Niv_Enum.AnnulationSousTrace)
        ' Each delivery note is loaded by key, its U_IXVINOR_MES field is set to "N" and it is
        ' saved. A non-zero result from Update is the failure signal.
        For Each BL In ColBLs
            SBOTools.addlog(faction & " : Annulation des modifications du BL " & BL.ToString, Niv_Enum.AnnulationDetail)

            oBL = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDeliveryNotes)
            oBL.GetByKey(BL)
            oBL.UserFields.Fields.Item("U_IXVINOR_MES").Value = "N"
            lret = oBL.Update()

            ' On failure, the last error code and text go to the status bar and the transaction
            ' opened above is rolled back. The Sub then returns without calling MarkAsUndone or
            ' RemovePJ.
            If lret <> 0 Then
                SBOcomp.GetLastError(ID, serr)
                SBOTools.SetStatusBarMessage("LocaOne : Impossible d'annuler les modification du BL! Err#" & ID.ToString & ":" & serr, CType(5, SAPbouiCOM.BoMessageTime), True)
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, Niv_Enum.AnnulationTrace, False, "Opération annulée")
                Exit Sub
            Else
                SBOTools.addlog("MiseEnService_ValidationBL : Modification du BL " & BL.ToString & " effectuée", Niv_Enum.AnnulationDetail)
            End If
        Next

        MarkAsUndone()

        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, Niv_Enum.AnnulationTrace, False, "Opération annulée")

        SBOTools.addlog(faction & " : Suppression des pièces jointes", Niv_Enum.AnnulationSousTrace)
        ' Reached only when every delivery note was updated, so attachments are removed only after
        ' a commit.
        RemovePJ()

        SBOTools.addlog(faction & " : Fin", Niv_Enum.AnnulationTrace)
    End Sub

    ''' <summary>
    ''' Builds "Mise en service ... depuis ..." from ColNewCS and ColBLs. For example, contracts
    ''' {12, 15} and delivery note {101} give "Mise en service des contrats de location 12, 15
    ''' depuis le BL 101".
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

        ToString &= " depuis "
        'Est -ce qu'on parle de plusieurs BL ou d'un seul ?
        If ColBLs.Count > 1 Then
            ToString &= "les BLs "
            For Each ID As Integer In ColBLs
                ToString &= ID.ToString & ", "
            Next
            ToString = ToString.Substring(0, ToString.Length - 2)
        Else
            ToString &= "le BL " & ColBLs(1).ToString
        End If
    End Function
End Class
