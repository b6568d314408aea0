' Undo operations for contract transfers and for service activations ("mise en service"). Each is
' a serializable object whose DoAnnulation reverses a recorded operation in the SAP Business One
' company through SBOcomp. Each class adds its own fields to the inherited serialization: a
' GetObjectData override writes them and a deserializing constructor reads the same keys back,
' while the parameterless constructor sets TypeOperation. The transfer undos run the inherited
' undo first, then move the original service contract back to its saved start date while keeping
' its length in days. The activation undos close the model quotation (all but the CD one), then
' call SupprimeCScréés, RestaureFEetCS and MarkAsUndone inside one transaction, commit, and call
' RemovePJ last.
Option Strict Off
Option Explicit On

Imports LorriNo.SBOTools
Imports LorriNo.clsSBOWrapping
Imports LocaOne.modLocaOne
Imports System.Runtime.Serialization
Imports SAPbobsCOM

''' <summary>
''' Transfer undo that extends the inherited one with AncienneDate, the contract start date to
''' restore once the base undo has run.
''' </summary>
<Serializable()> Class clsAnnulTransfertCG_CS
    Inherits clsAnnulTransfertLD_CS

    ''' <summary>
    ''' The base call comes first so inherited fields are stored as well; the key name must match
    ''' the one read in the deserializing constructor.
    ''' </summary>
    Public Overrides Overloads Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("AncienneDate", AncienneDate)
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        ' If the stream has no AncienneDate key, GetDateTime throws and the date falls back to
        ' Nothing, which makes DoAnnulation skip the date restore entirely.
        Try
            AncienneDate = info.GetDateTime("AncienneDate")
        Catch e As Exception
            AncienneDate = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Shifts contract ContractID back to AncienneDate while keeping its length in days. Example: a
    ''' contract running 1 Mar to 31 Mar gives 30 days; with AncienneDate 15 Jan, start becomes 15
    ''' Jan and end 14 Feb.
    ''' </summary>
    Public Overrides Sub DoAnnulation()
        Dim oCS As ServiceContracts

        MyBase.DoAnnulation()

        ' Runs only when the transfer used a different contract and a date was saved. For a Date,
        ' "= Nothing" compares with the default DateTime value, which is what the deserializing
        ' fallback stores.
        If ContractID <> NewContractID And Not AncienneDate = Nothing Then
            'Revert to previous contract dates
            oCS = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)
            ' If no contract has this key, the dates are left untouched and no error is raised.
            If oCS.GetByKey(ContractID) Then
                Dim NbJoursContrat As Integer

                ' The length must be measured on the current dates before the assignments below
                ' overwrite them.
                NbJoursContrat = DateDiff(DateInterval.Day, oCS.StartDate, oCS.EndDate)

                oCS.StartDate = AncienneDate
                oCS.EndDate = DateAdd(DateInterval.Day, NbJoursContrat, oCS.StartDate)

                Dim i As Integer
                ' Every contract line receives the header's new dates, so lines and header stay
                ' aligned.
                For i = 0 To oCS.Lines.Count - 1
                    oCS.Lines.SetCurrentLine(i)
                    oCS.Lines.StartDate = oCS.StartDate
                    oCS.Lines.EndDate = oCS.EndDate
                Next

                ' Update returns 0 on success. The base undo has already happened at this point,
                ' so the message gives the start date and the computed end date for setting them
                ' by hand.
                If oCS.Update <> 0 Then
                    Throw New ExceptionAnnulation("AnnulTransfertCG_CS : Le transfert a été annulé, néanmoins, les anciennes date du contrat n'ont pu être rétablies (début : " & Format(AncienneDate, "dd/MM/yyyy") & " ; Fin : " & Format(AncienneDate.AddDays(NbJoursContrat), "dd/MM/yyyy") & ")", True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only tags the operation type; AncienneDate stays at its default here.
    ''' </summary>
    Public Sub New()
        TypeOperation = enTypeOperation.TransfertCG_CS
    End Sub

    ''' <summary>
    ''' Description shown for the operation. The warning is appended only when a separate new
    ''' contract exists, because the undo removes it.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim tmp As String
        tmp = "Transfert du contrat de garantie n°" & ContractID & " qui appratenais à " & Client
        If Not NewContractID Is Nothing AndAlso ContractID <> NewContractID Then
            tmp = tmp & vbCrLf & "Attention : le contrat de garantie n°" & NewContractID & " sera supprimé, et la/les FE réintégré au contrat initial (n°" & ContractID & ") lors de l'annulation"
        End If
        Return tmp
    End Function
End Class

''' <summary>
''' Same date restore as clsAnnulTransfertCG_CS, but for one FE, keyed on AncienContractId instead
''' of ContractID.
''' </summary>
<Serializable()> Class clsAnnulTransfertCG_FE
    Inherits clsAnnulTransfertLD_FE

    Public Overrides Overloads Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("AncienneDate", AncienneDate)
    End Sub

    ''' <summary>
    ''' As in the CS variant, a missing AncienneDate key is tolerated and disables the date restore.
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        Try
            AncienneDate = info.GetDateTime("AncienneDate")
        Catch e As Exception
            AncienneDate = Nothing
        End Try
    End Sub

    Public Sub New()
        TypeOperation = enTypeOperation.TransfertCG_FE
    End Sub

    ''' <summary>
    ''' Mirrors clsAnnulTransfertCG_CS.DoAnnulation line for line, with AncienContractId in place of
    ''' ContractID, including the day-count shift and the manual-fix message.
    ''' </summary>
    Public Overrides Sub DoAnnulation()
        Dim oCS As ServiceContracts

        MyBase.DoAnnulation()

        If AncienContractId <> NewContractId And Not AncienneDate = Nothing Then
            'Revert to previous contract dates
            oCS = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)
            If oCS.GetByKey(AncienContractId) Then
                Dim NbJoursContrat As Integer

                NbJoursContrat = DateDiff(DateInterval.Day, oCS.StartDate, oCS.EndDate)

                oCS.StartDate = AncienneDate
                oCS.EndDate = DateAdd(DateInterval.Day, NbJoursContrat, oCS.StartDate)

                Dim i As Integer
                For i = 0 To oCS.Lines.Count - 1
                    oCS.Lines.SetCurrentLine(i)
                    oCS.Lines.StartDate = oCS.StartDate
                    oCS.Lines.EndDate = oCS.EndDate
                Next

                If oCS.Update <> 0 Then
                    Throw New ExceptionAnnulation("AnnulTransfertCG_FE : Le transfert a été annulé, néanmoins, les anciennes date du contrat n'ont pu être rétablies (début : " & Format(AncienneDate, "dd/MM/yyyy") & " ; Fin : " & Format(AncienneDate.AddDays(NbJoursContrat), "dd/MM/yyyy") & ")", True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same warning logic as the CS variant, naming the single FE by IdFE.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim tmp As String
        tmp = "Transfert de la FE n°" & IdFE & " qui appratenais à " & Client
        If Not NewContractId Is Nothing AndAlso AncienContractId <> NewContractId Then
            tmp = tmp & vbCrLf & "Attention : le contrat de garantie n°" & NewContractId & " sera supprimé, et la FE réintégré au contrat initial (n°" & AncienContractId & ") lors de l'annulation"
        End If
        Return tmp
    End Function
End Class


''' <summary>
''' Common base for the LD activation undos. It adds no state; its serialization members only
''' forward to clsAnnulMiseEnService_generic so subclasses can chain through it.
''' </summary>
<Serializable()> Public MustInherit Class clsAnnulMiseEnServiceLD_generic
    Inherits clsAnnulMiseEnService_generic

    Public Overrides Overloads Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Sub New()

    End Sub
End Class

''' <summary>
''' Activation undo started from delivery notes. ColBLs holds the delivery note keys whose
''' U_IXVINOR_MES field is reset to "N".
''' </summary>
<Serializable()> Class clsAnnulMiseEnServiceLD_BL
    Inherits clsAnnulMiseEnServiceLD_generic

    Public Overrides Overloads Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)

        ' Any failure is replaced by a generic exception, so the original cause is not kept.
        Try
            info.AddValue("ColBLs", ColBLs)
        Catch e As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    Public Sub New()
        ColBLs = New Collection
        TypeOperation = enTypeOperation.MiseEnServiceLD_BL
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        ' The empty Collection only supplies the type passed to GetValue and is then replaced by
        ' the stored one; a missing key throws.
        ColBLs = New Collection

        Try
            ColBLs = info.GetValue("ColBLs", ColBLs.GetType)
        Catch e As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub

    ''' <summary>
    ''' Order matters. The quotation is closed before the transaction opens. Contract deletion,
    ''' restore, delivery note updates and MarkAsUndone all run inside the transaction, and RemovePJ
    ''' runs only after the commit.
    ''' </summary>
    Public Overrides Sub DoAnnulation()
        Dim SAPFuncName As String = "Annulation Mise en service LLD depuis BL"
        Dim RetCode As Integer
        Dim DocKey As Integer
        Dim ErrCode As Integer
        Dim ErrMsg As String = ""
        Dim oRecordSet As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

        AddLog(SAPFuncName & " : Début", LogLevelEnum.NoLog)

        ' Quotes in DevisModele are doubled so the value stays inside the SQL literal. If no
        ' quotation (OQUT) has that DocEntry, nothing is closed and the undo continues.
        oRecordSet.DoQuery("select DocNum from OQUT where docEntry='" & Replace(DevisModele, "'", "''") & "'")
        If Not oRecordSet.EoF Then frmDevis.CloseDevis(CType(oRecordSet.Fields.Item(0).Value, Object).ToString)

        StartTransaction()

        SupprimeCScréés(SAPFuncName)

        RestaureFEetCS(SAPFuncName)

        Dim oBL As Documents
        AddLog(SAPFuncName & " : Annulation des modifications des BL", 4)
        ' Under Option Strict Off, each Collection item is converted to Integer when assigned to
        ' DocKey.
        For Each DocKey In ColBLs
            AddLog(SAPFuncName & " : Annulation des modifications du BL " & DocKey.ToString, 5)
            oBL = SBOcomp.GetBusinessObject(BoObjectTypes.oDeliveryNotes)
            oBL.GetByKey(DocKey)

            oBL.UserFields.Fields.Item("U_IXVINOR_MES").Value = "N"
            RetCode = oBL.Update
            ' A failed update rolls back everything done since StartTransaction, including the
            ' contract deletion and restore. It then leaves the sub, so MarkAsUndone and RemovePJ
            ' do not run.
            If RetCode <> 0 Then
                SBOcomp.GetLastError(ErrCode, ErrMsg)
                SetStatusBarMessage("LocaOne : Impossible d'annuler les modification du BL! Err#" & ErrCode.ToString & ":" & ErrMsg, CType(5, SAPbouiCOM.BoMessageTime), True)
                EndTransaction(BoWfTransOpt.wf_RollBack, True, LogLevelEnum.NoLog, False, "Opération annulée")
                Exit Sub
            End If
            AddLog("MiseEnService_ValidationBL : Modification du BL " & DocKey.ToString & " effectuée", 5)
        Next

        ' Reached only once every delivery note has been updated.
        MarkAsUndone()

        EndTransaction(BoWfTransOpt.wf_Commit, True, LogLevelEnum.NoLog, False, "Opération annulée")

        AddLog(SAPFuncName & " : Suppression des pièces jointes", LogLevelEnum.TraceDebug)
        RemovePJ()

        AddLog(SAPFuncName & " : Fin", LogLevelEnum.NoLog)
    End Sub

    ''' <summary>
    ''' Example: with ColNewCS {101, 102} and ColBLs {7}, this gives "Mise en service des contrats
    ''' de location 101, 102 depuis le BL 7". Substring drops the trailing ", ". Collection is
    ''' 1-based, so index 1 is the single entry, and each collection needs at least one item.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim Tmp As String = "Mise en service "
        If ColNewCS.Count > 1 Then
            Tmp = Tmp & "des contrats de location "
            Dim i As Integer
            For Each i In ColNewCS
                Tmp = Tmp & i.ToString & ", "
            Next
            Tmp = Tmp.Substring(0, Tmp.Length - 2)
        Else
            Tmp = Tmp & "du contrat de location " & ColNewCS(1).ToString
        End If

        Tmp = Tmp & " depuis "

        If ColBLs.Count > 1 Then
            Tmp = Tmp & "les BLs "
            Dim i As Integer
            For Each i In ColBLs
                Tmp = Tmp & i.ToString & ", "
            Next
            Tmp = Tmp.Substring(0, Tmp.Length - 2)
        Else
            Tmp = Tmp & "le BL " & ColBLs(1).ToString
        End If

        Return Tmp
    End Function
End Class

''' <summary>
''' Activation undo started from FE records. ColFEs is serialized with the object, but DoAnnulation
''' only uses the inherited helpers.
''' </summary>
<Serializable()> Class clsAnnulMiseEnServiceLD_FE
    Inherits clsAnnulMiseEnServiceLD_generic

    Public Overrides Overloads Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)

        Try
            info.AddValue("ColFEs", ColFEs)
        Catch e As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    Public Sub New()
        ColFEs = New Collection
        TypeOperation = enTypeOperation.MiseEnServiceLD_FE
    End Sub

    ''' <summary>
    ''' Same pattern as the delivery note variant: the empty Collection only provides the type for
    ''' GetValue.
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        ColFEs = New Collection

        Try
            ColFEs = info.GetValue("ColFEs", ColFEs.GetType)
        Catch e As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub

    ''' <summary>
    ''' Same sequence as clsAnnulMiseEnServiceLD_BL without the delivery note step, so the commit is
    ''' issued without any rollback branch here.
    ''' </summary>
    Public Overrides Sub DoAnnulation()
        Dim SAPFuncName As String = "Annulation Mise en service LLD depuis FE"
        Dim oRecordSet As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

        AddLog(SAPFuncName & " : Début", LogLevelEnum.NoLog)

        oRecordSet.DoQuery("select DocNum from OQUT where docEntry='" & Replace(DevisModele, "'", "''") & "'")
        If Not oRecordSet.EoF Then frmDevis.CloseDevis(CType(oRecordSet.Fields.Item(0).Value, Object).ToString)

        StartTransaction()

        SupprimeCScréés(SAPFuncName)

        RestaureFEetCS(SAPFuncName)

        MarkAsUndone()

        EndTransaction(BoWfTransOpt.wf_Commit, True, LogLevelEnum.NoLog, False, "Opération annulée")

        AddLog(SAPFuncName & " : Suppression des pièces jointes", LogLevelEnum.TraceDebug)
        RemovePJ()

        AddLog(SAPFuncName & " : Fin", LogLevelEnum.NoLog)
    End Sub

    ''' <summary>
    ''' Lists only the new contracts; the FE records are not named in the text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim Tmp As String = "Mise en service "
        If ColNewCS.Count > 1 Then
            Tmp = Tmp & "des contrats de location "
            Dim i As Integer
            For Each i In ColNewCS
                Tmp = Tmp & i.ToString & ", "
            Next
            Tmp = Tmp.Substring(0, Tmp.Length - 2)
        Else
            Tmp = Tmp & "du contrat de location " & ColNewCS(1).ToString
        End If
        Return Tmp
    End Function
End Class

''' <summary>
''' Base for CD activation undos. It supplies the "location ponctuelle" wording of ToString to its
''' subclasses.
''' </summary>
<Serializable()> Public MustInherit Class clsAnnulMiseEnServiceCD_generic
    Inherits clsAnnulMiseEnService_generic

    Public Overrides Overloads Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Sub New()

    End Sub

    Public Overrides Function ToString() As String
        Dim Tmp As String = "Mise en service "
        If ColNewCS.Count > 1 Then
            Tmp = Tmp & "des contrats de location ponctuelle "
            Dim i As Integer
            For Each i In ColNewCS
                Tmp = Tmp & i.ToString & ", "
            Next
            Tmp = Tmp.Substring(0, Tmp.Length - 2)
        Else
            Tmp = Tmp & "du contrat de location ponctuelle " & ColNewCS(1).ToString
        End If
        Return Tmp
    End Function
End Class

''' <summary>
''' Adds no fields, so both serialization members just forward to the base.
''' </summary>
<Serializable()> Class clsAnnulMiseEnServiceCD_FE
    Inherits clsAnnulMiseEnServiceCD_generic

    Public Overrides Overloads Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

    Public Sub New()
        TypeOperation = enTypeOperation.MiseEnServiceCD
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Unlike the LD and CE undos, no quotation is looked up or closed before the transaction
    ''' starts.
    ''' </summary>
    Public Overrides Sub DoAnnulation()
        Dim SAPFuncName As String = "Annulation Mise en service LCD depuis FE"
        AddLog(SAPFuncName & " : Début", LogLevelEnum.NoLog)

        StartTransaction()

        SupprimeCScréés(SAPFuncName)

        RestaureFEetCS(SAPFuncName)

        MarkAsUndone()

        EndTransaction(BoWfTransOpt.wf_Commit, True, LogLevelEnum.NoLog, False, "Opération annulée")

        AddLog(SAPFuncName & " : Suppression des pièces jointes", LogLevelEnum.TraceDebug)
        RemovePJ()

        AddLog(SAPFuncName & " : Fin", LogLevelEnum.NoLog)
    End Sub
End Class

''' <summary>
''' Base for CE activation undos. ToString uses the "contrat(s) d'entretien" wording, with the same
''' 1-based single-entry rule as the other variants.
''' </summary>
<Serializable()> Public MustInherit Class clsAnnulMiseEnServiceCE_generic
    Inherits clsAnnulMiseEnService_generic

    Public Overrides Overloads Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Sub New()

    End Sub

    Public Overrides Function ToString() As String
        Dim Tmp As String = "Mise en service "
        If ColNewCS.Count > 1 Then
            Tmp = Tmp & "des contrats d'entretien "
            Dim i As Integer
            For Each i In ColNewCS
                Tmp = Tmp & i.ToString & ", "
            Next
            Tmp = Tmp.Substring(0, Tmp.Length - 2)
        Else
            Tmp = Tmp & "du contrat d'entretien " & ColNewCS(1).ToString
        End If
        Return Tmp
    End Function
End Class

''' <summary>
''' Activation undo started from existing contracts. ColCSs keeps their keys across serialization.
''' </summary>
<Serializable()> Class clsAnnulMiseEnServiceCE_CS
    Inherits clsAnnulMiseEnServiceCE_generic

    Public Overrides Overloads Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)

        Try
            info.AddValue("ColCSs", ColCSs)
        Catch e As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    Public Sub New()
        ColCSs = New Collection
        TypeOperation = enTypeOperation.MiseEnServiceCE_CS
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        ColCSs = New Collection

        Try
            ColCSs = info.GetValue("ColCSs", ColCSs.GetType)
        Catch e As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub

    ''' <summary>
    ''' Same order as the other activation undos: close the quotation, then SupprimeCScréés,
    ''' RestaureFEetCS and MarkAsUndone in one transaction, commit, and RemovePJ last.
    ''' </summary>
    Public Overrides Sub DoAnnulation()
        Dim SAPFuncName As String = "Annulation Mise en service de CS d'entretien depuis CS"
        Dim oRecordSet As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

        AddLog(SAPFuncName & " : Début", LogLevelEnum.NoLog)

        oRecordSet.DoQuery("select DocNum from OQUT where docEntry='" & Replace(DevisModele, "'", "''") & "'")
        If Not oRecordSet.EoF Then frmDevis.CloseDevis(CType(oRecordSet.Fields.Item(0).Value, Object).ToString)
        StartTransaction()

        SupprimeCScréés(SAPFuncName)

        RestaureFEetCS(SAPFuncName)

        MarkAsUndone()

        EndTransaction(BoWfTransOpt.wf_Commit, True, LogLevelEnum.NoLog, False, "Opération annulée")

        AddLog(SAPFuncName & " : Suppression des pièces jointes", LogLevelEnum.TraceDebug)
        RemovePJ()

        AddLog(SAPFuncName & " : Fin", LogLevelEnum.NoLog)
    End Sub
End Class


''' <summary>
''' FE-based CE variant. ColFEs is serialized and restored exactly as in clsAnnulMiseEnServiceLD_FE.
''' </summary>
<Serializable()> Class clsAnnulMiseEnServiceCE_FE
    Inherits clsAnnulMiseEnServiceCE_generic

    Public Overrides Overloads Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)

        Try
            info.AddValue("ColFEs", ColFEs)
        Catch e As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    Public Sub New()
        ColFEs = New Collection
        TypeOperation = enTypeOperation.MiseEnServiceCE_FE
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        ColFEs = New Collection

        Try
            ColFEs = info.GetValue("ColFEs", ColFEs.GetType)
        Catch e As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub

    ''' <summary>
    ''' Identical flow to clsAnnulMiseEnServiceCE_CS.DoAnnulation; only the name written to the log
    ''' differs.
    ''' </summary>
    Public Overrides Sub DoAnnulation()
        Dim SAPFuncName As String = "Annulation Mise en service de CS d'entretien depuis FE"
        Dim oRecordSet As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

        AddLog(SAPFuncName & " : Début", LogLevelEnum.NoLog)

        oRecordSet.DoQuery("select DocNum from OQUT where docEntry='" & Replace(DevisModele, "'", "''") & "'")
        If Not oRecordSet.EoF Then frmDevis.CloseDevis(CType(oRecordSet.Fields.Item(0).Value, Object).ToString)

        StartTransaction()

        SupprimeCScréés(SAPFuncName)

        RestaureFEetCS(SAPFuncName)

        MarkAsUndone()

        EndTransaction(BoWfTransOpt.wf_Commit, True, LogLevelEnum.NoLog, False, "Opération annulée")

        AddLog(SAPFuncName & " : Suppression des pièces jointes", LogLevelEnum.TraceDebug)
        RemovePJ()

        AddLog(SAPFuncName & " : Fin", LogLevelEnum.NoLog)
    End Sub
End Class
