' Defines the cancellation of a service start-up launched from the delivery documents listed in
' ColBLs. The abstract base only forwards construction and serialization to
' clsAnnulMiseEnService_generic, and the concrete class adds ColBLs, serialized under "ColBLs".
' DoAnnulation closes the quotation found from DevisModele. Inside one transaction it then runs
' the inherited delete and restore steps and resets U_IXVINOR_MES to "N" on each listed
' oDeliveryNotes document. A failed update rolls back and stops before MarkAsUndone; otherwise the
' work is committed and attachments are removed.
Option Strict On
Option Explicit On
Imports System.Runtime.Serialization
Imports LorriNo.SBOTools
<Serializable()> _
Public MustInherit Class clsAnnulMiseEnServiceLD_generic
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

End Class
<Serializable()> _
Friend Class clsAnnulMiseEnServiceLD_BL
    Inherits clsAnnulMiseEnServiceLD_generic

    '************************************************************************************************************************
    '                                       Tout ce qui est relatif au BL à l'origine de la création des contrats
    '************************************************************************************************************************
    Public ColBLs As New Collection

    '******************************************
    ' !!! Dans ce qui suit, il ne faut rien modifier des lignes ci dessous
    '******************************************

    Public Sub New()
        MyBase.New()
        TypeOperation = enTypeOperation.MiseEnServiceLD_BL
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        
        ' The field initializer has already made ColBLs a Collection, which gives GetType its
        ' type. A stream lacking "ColBLs" fails with a generic exception.
        Try
            ColBLs = DirectCast(info.GetValue("ColBLs", ColBLs.GetType), Collection)
        Catch ex As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub

    Overloads Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
        Try
            info.AddValue("ColBLs", ColBLs)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    Public Overrides Sub DoAnnulation()
        Dim ProcName As String = "Annulation Mise en service LLD depuis BL"
        Dim I As Integer
        Dim ErrCode As Integer
        Dim RetVal As Integer
        Dim ErrMsg As String = ""

        Dim oRset As SAPbobsCOM.Recordset
        oRset = DirectCast(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        AddLog(ProcName & " : Début", 3)
        ' Single quotes in DevisModele are doubled so they stay inside the literal. When no
        ' quotation row matches, nothing is closed.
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

        AddLog(ProcName & " : Annulation des modifications des BL", 4)
        Dim oBL As SAPbobsCOM.Documents

        '#212
        For Each I In ColBLs
            AddLog(ProcName & " : Annulation des modifications du BL " & I.ToString, 5)
            oBL = DirectCast(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDeliveryNotes), SAPbobsCOM.Documents)
            oBL.GetByKey(I)

            oBL.UserFields.Fields.Item("U_IXVINOR_MES").Value = "N"
            RetVal = oBL.Update
            ' Update returns 0 on success. On any other value, the error code and text go to the
            ' status bar, and the transaction is ended with wf_RollBack. The method then returns,
            ' so MarkAsUndone and RemovePJ are skipped.
            If RetVal <> 0 Then
                '#564
                SBOcomp.GetLastError(ErrCode, ErrMsg)
                SetStatusBarMessage("LocaOne : Impossible d'annuler les modification du BL! Err#" & ErrCode.ToString & ":" & ErrMsg, _
                                    CType(5, SAPbouiCOM.BoMessageTime), True)
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Exit Sub
            End If
            AddLog("MiseEnService_ValidationBL : Modification du BL " & I.ToString & " effectuée", 5)
        Next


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
    ''' Example: ColNewCS {7} and ColBLs {30, 31} give "Mise en service du contrat de location 7
    ''' depuis les BLs 30, 31". Each list switches to plural wording above one entry and otherwise
    ''' reads index 1, so both collections need at least one entry.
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
        Out &= " depuis "
        If ColBLs.Count > 1 Then
            Out &= "les BLs "
            For Each I As Integer In ColBLs
                Out &= I.ToString & ", "
            Next
            Out = Out.Substring(0, Out.Length - 2)
        Else
            Out &= "le BL " & ColBLs(1).ToString
        End If
        Return Out
    End Function
End Class
