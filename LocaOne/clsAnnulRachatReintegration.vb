' Undoes three kinds of rental operations (buyback, contract reintegration, equipment-card
' reintegration) in SAP Business One through the DI API. Each class derives from clsAnnulation,
' serializes its undo data under named keys through ISerializable, and overrides DoAnnulation.
' Every DoAnnulation opens a transaction through SBOTools, restores records, calls MarkAsUndone
' before the commit, and calls RemovePJ only after the commit. The reintegration undos read
' hashtables keyed by contract number: they reactivate contracts, give each equipment card back
' its contract's customer, rebuild serial-number contract lines from OINS, then call
' CorrectServiceContractNextKey. An ExceptionAnnulation flag tells the caller whether data was
' already committed when the failure occurred.
#Region "Imports"
Imports System.Runtime.Serialization
Imports SAPbobsCOM
Imports LorriNo
#End Region

''' <summary>
''' Classe permettant de réintégrer un contrat de location
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Friend Class clsAnnulRachat
    Inherits clsAnnulation
    Implements ISerializable

#Region "attributs"
    ''' <summary>
    ''' Persisted under the key "IdFE", so the name used in GetObjectData and in the deserialization
    ''' constructor must stay the same.
    ''' </summary>
    Public IdFE As String
#End Region

#Region "constructeur"
    Public Sub New()
        Me.TypeOperation = enTypeOperation.Rachat
    End Sub
#End Region

#Region "Serialisation"
    ''' <summary>
    ''' Writes the base class data first, then this class's own value. Any failure is replaced by a
    ''' generic exception, so the original cause is not passed on.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Try
            MyBase.GetObjectData(info, context)
            info.AddValue("IdFE", Me.IdFE)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub
    ''' <summary>
    ''' The base constructor restores the inherited state before this class reads its own key. A
    ''' missing "IdFE" entry ends up as the generic "désérialiser" exception.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        Try
            Me.IdFE = info.GetString("IdFE")
        Catch ex As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub
#End Region

#Region "Fonction d'annulation"
    ''' <summary>
    ''' RestaureFEetCS and MarkAsUndone run inside the transaction. RemovePJ runs after the
    ''' commit, so if it fails the restored data stays committed. The catch rolls back only while a
    ''' transaction is still open.
    ''' </summary>
    Public Overrides Sub DoAnnulation()
        Dim bCommitted As Boolean = False
        Try
            SBOTools.AddLog("Annulation Rachat : Début", 3)
            SBOTools.StartTransaction()
            RestaureFEetCS("Annulation Rachat")
            Me.MarkAsUndone()
            SBOTools.EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
            bCommitted = True
            RemovePJ()
            SBOTools.AddLog("Annulation Rachat : Fin", 4)
        Catch ex As Exception
            If SBOTools.InTransaction Then
                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
            ' The original exception is reduced to its message. The flag is True only when the
            ' failure happens after the commit, as in the other classes.
            Throw New ExceptionAnnulation(ex.Message, bCommitted)
        End Try
    End Sub
#End Region

#Region "Fonction d'affichage"
    Overrides Function ToString() As String
    End Function
#End Region

End Class

''' <summary>
''' Classe permettant d'annuler une annulation 
'''   d'une réintégration de fiche équipement (on repose des contrats de location)
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Friend Class clsAnnulReintegrationLD_CS
    Inherits clsAnnulation
    Implements ISerializable

#Region "Attributs"
    ''' <summary>
    ''' Keyed by contract number as a string, since each key goes through CInt. Each value is a
    ''' Collection of equipment InsID strings to put back on that contract.
    ''' </summary>
    Public CorrespondanceCSRIN_FE As Hashtable
    ''' <summary>
    ''' Keyed like CorrespondanceCSRIN_FE. It gives ReactiveCS the status to restore for each
    ''' contract.
    ''' </summary>
    Public CorrespondanceCSRIN_Status As Hashtable
    ''' <summary>
    ''' Keyed like CorrespondanceCSRIN_FE. It gives ReactiveCS the termination date to restore for
    ''' each contract.
    ''' </summary>
    Public CorrespondanceCSRIN_TermDate As Hashtable
#End Region

#Region "constructeur"
    Public Sub New()
        Me.TypeOperation = enTypeOperation.ReintegrationCS
    End Sub
#End Region

#Region "Serialisation"
    ''' <summary>
    ''' Each Hashtable is stored whole, with its Collection values, so those values must be
    ''' serializable too. The key strings here must match those read in the deserialization
    ''' constructor.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Try
            MyBase.GetObjectData(info, context)
            info.AddValue("CorrespondanceCSRIN_FE", Me.CorrespondanceCSRIN_FE)
            info.AddValue("CorrespondanceCSRIN_Status", Me.CorrespondanceCSRIN_Status)
            info.AddValue("CorrespondanceCSRIN_TermDate", Me.CorrespondanceCSRIN_TermDate)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        Try
            ' Type.GetType resolves the Hashtable type by name. If an entry is missing or has the
            ' wrong type, the generic deserialization exception is raised.
            Me.CorrespondanceCSRIN_FE = CType(info.GetValue("CorrespondanceCSRIN_FE", Type.GetType("System.Collections.Hashtable")), Hashtable)
            Me.CorrespondanceCSRIN_Status = CType(info.GetValue("CorrespondanceCSRIN_Status", Type.GetType("System.Collections.Hashtable")), Hashtable)
            Me.CorrespondanceCSRIN_TermDate = CType(info.GetValue("CorrespondanceCSRIN_TermDate", Type.GetType("System.Collections.Hashtable")), Hashtable)
        Catch ex As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub
#End Region

#Region "Fonction d'annulation"
    Public Overrides Sub DoAnnulation()
        ' The three DI objects are created once, before the transaction starts, and reused for
        ' every contract and equipment card. Each GetByKey or DoQuery overwrites what they held
        ' before.
        Dim oEquipment As SAPbobsCOM.CustomerEquipmentCards = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards), SAPbobsCOM.CustomerEquipmentCards)
        Dim oServiceContract As SAPbobsCOM.ServiceContracts = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts), SAPbobsCOM.ServiceContracts)
        Dim oSer As SAPbobsCOM.Recordset = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)

        SBOTools.AddLog("ReintegrationLD_CS_Annulation : Début", 3)

        ' StartTransaction sits outside the Try, so if the transaction cannot be opened, the
        ' exception propagates without any rollback attempt.
        SBOTools.StartTransaction()
        Try
        Dim ListIns As Collection
        Dim sKeyCS As String
        Dim j As Integer
        Dim sKeyEQP As String
        'Reinitialiser le lieu d'instalaltion
        For Each sKeyCS In CorrespondanceCSRIN_FE.Keys
            SBOTools.AddLog("ReintegrationLD_CS_Annulation : Contrat " & sKeyCS, 3)
            ' ReactiveCS runs first with the saved status and termination date. The contract is
            ' loaded with GetByKey only afterwards, so the object edited below is read after that
            ' call.
            ReactiveCS(CInt(sKeyCS), CorrespondanceCSRIN_Status(sKeyCS), CorrespondanceCSRIN_TermDate(sKeyCS))

            ' Each explicit failure path rolls back before throwing. The catch below then finds no
            ' open transaction and only rethrows, which avoids a second rollback.
            If Not oServiceContract.GetByKey(CInt(sKeyCS)) Then
                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation("ReintegrationLD_CS_Annulation : Impossible d'acceder au contrat n°" & sKeyCS, False)
            End If
            ' The contract type is set before any lines are written, so the lines filled below are
            ' serial-number lines tied to equipment cards.
            oServiceContract.ContractType = BoContractTypes.ct_SerialNumber
            j = 0
            ' The values come back as Object and are cast to Collection. Each element is read as a
            ' String equipment key.
            ListIns = CType(CorrespondanceCSRIN_FE(sKeyCS), Collection)
            For Each sKeyEQP In ListIns
                SBOTools.AddLog("ReintegrationLD_CS_Annulation : InsID " & sKeyEQP, 3)
                If Not oEquipment.GetByKey(CInt(sKeyEQP)) Then
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation("ReintegrationLD_CS_Annulation : Impossible d'acceder à l'équipement n°" & sKeyEQP, False)
                End If
                ' Each equipment card gets the customer of the contract it is being put back on,
                ' and its agency user field is cleared.
                oEquipment.CustomerCode = oServiceContract.CustomerCode
                oEquipment.UserFields.Fields.Item("U_IXVINOR_AgenceInt").Value = ""
                ' A non-zero return from Update means the DI API refused the change.
                ' GetLastErrorDescription supplies the reason included in the message.
                If oEquipment.Update() <> 0 Then
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation("ReintegrationLD_CS_Annulation : Impossible de modifier l'équipement n°" & sKeyEQP & " : " & SBOcomp.GetLastErrorDescription(), False)
                End If
                ' The first equipment is written into the line the contract's Lines object
                ' currently points at; only the following ones call Add. For example, three
                ' equipment cards give two Add calls and three filled lines.
                If j <> 0 Then
                    oServiceContract.Lines.Add()
                End If
                j = j + 1
                ' The key goes through CInt before being concatenated into the SQL, so only a
                ' number reaches the query text.
                oSer.DoQuery("SELECT InternalSN, ItemCode, ItemName, ItemGroup, manufSN,InsID FROM OINS WHERE InsID =" & CInt(sKeyEQP))
                ' When OINS has no row for this InsID, the current line's item and serial fields
                ' are left as they were.
                If Not oSer.EoF Then
                    oServiceContract.Lines.ItemName = oSer.Fields.Item("ItemName").Value.ToString
                    oServiceContract.Lines.ItemCode = oSer.Fields.Item("ItemCode").Value.ToString
                    oServiceContract.Lines.ItemGroup = CInt(oSer.Fields.Item("ItemGroup").Value.ToString)
                    oServiceContract.Lines.InternalSerialNum = oSer.Fields.Item("InternalSN").Value.ToString
                    oServiceContract.Lines.ManufacturerSerialNum = oSer.Fields.Item("manufSN").Value.ToString
                End If
            Next
            ' The contract is updated once, after all of its lines are filled. A failure here
            ' rolls back the work done on every contract processed so far.
            If oServiceContract.Update() <> 0 Then
                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation("ReintegrationLD_CS_Annulation : Impossible de modifier le contrat n°" & sKeyCS & " : " & SBOcomp.GetLastErrorDescription(), False)
            End If
        Next

        ' Here it is called inside the transaction, before the commit, as in the buyback undo.
        Me.MarkAsUndone()
        SBOTools.EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
        Catch ex As Exception
            ' Also reached by exceptions that no explicit check caught, such as a CInt failure or
            ' a COM error. In those cases the transaction is still open and gets rolled back here.
            If SBOTools.InTransaction Then
                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
            ' A bare Throw keeps the original exception and its stack, so ExceptionAnnulation
            ' raised above reaches the caller with its False flag unchanged.
            Throw
        End Try
        ' RemovePJ runs after the commit and outside the Try. If it fails, its exception
        ' propagates as is while the restored data stays committed.
        Me.RemovePJ()

        SBOTools.AddLog("ReintegrationLD_CS_Annulation : Correction des appels de service", 4)
        ' This correction runs after the commit, so a failure raises ExceptionAnnulation with True
        ' to signal that the undo itself is already saved.
        If Not SBOTools.CorrectServiceContractNextKey Then
            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            Throw New ExceptionAnnulation("La réintégration du contrat de location a(ont) été annulée(s), mais la correction des appels de service a échouée. Merci de contacter votre support.", True)
        End If

        SBOTools.AddLog("ReintegrationLD_CS_Annulation : réintégration annulée", 4)
    End Sub
#End Region

#Region "Fonction d'affichage"
    Overrides Function ToString() As String
        ' Builds the label from the operation number and the contract keys. With keys "12" and
        ' "15", the result ends with "Concernant le(s) contrat(s) 12, 15." Hashtable key order is
        ' not guaranteed, so the keys may appear in a different order.
        Dim sRtn As String = "Réintégration n°" & Me.NumOperation
        If Me.CorrespondanceCSRIN_FE.Count > 0 Then
            sRtn &= ControlChars.NewLine & "Concernant le(s) contrat(s) "
            Dim sKeyCS As String
            For Each sKeyCS In Me.CorrespondanceCSRIN_FE.Keys
                sRtn &= sKeyCS & ", "
            Next
            ' The Count check guarantees at least one trailing ", " to cut, and the final period
            ' replaces it.
            sRtn = sRtn.Substring(0, sRtn.Length - 2) & "."
        End If
        Return sRtn
    End Function
#End Region

End Class

''' <summary>
''' Classe permettant d'annuler une annulation 
'''   d'une réintégration de fiche équipement
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Friend Class clsAnnulReintegrationLD_FE
    Inherits clsAnnulation
    Implements ISerializable

#Region "Attributs"
    ''' <summary>
    ''' Contracts fully affected by the reintegration: contract number string mapped to a Collection
    ''' of equipment InsID strings. These contracts are reactivated in phase 2.
    ''' </summary>
    Public CorrespondanceCSRIN_FE As Hashtable
    ''' <summary>
    ''' Same shape as CorrespondanceCSRIN_FE, but for contracts only partly affected. Their lines
    ''' are re-added in phase 1 without calling ReactiveCS.
    ''' </summary>
    Public CorrespondanceCSPartiels_FE As Hashtable
    Public CorrespondanceCSRIN_Status As Hashtable
    Public CorrespondanceCSRIN_TermDate As Hashtable
#End Region

#Region "constructeur"
    Public Sub New()
        Me.TypeOperation = enTypeOperation.ReintegrationFE
    End Sub
#End Region

#Region "Serialisation"
    ''' <summary>
    ''' Same pattern as the other classes, with one more key for the partial contracts. Entries are
    ''' found by key name, not by the order they are written.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Try
            MyBase.GetObjectData(info, context)
            info.AddValue("CorrespondanceCSRIN_FE", Me.CorrespondanceCSRIN_FE)
            info.AddValue("CorrespondanceCSRIN_Status", Me.CorrespondanceCSRIN_Status)
            info.AddValue("CorrespondanceCSRIN_TermDate", Me.CorrespondanceCSRIN_TermDate)
            info.AddValue("CorrespondanceCSPartiels_FE", Me.CorrespondanceCSPartiels_FE)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        Try
            Me.CorrespondanceCSRIN_FE = CType(info.GetValue("CorrespondanceCSRIN_FE", Type.GetType("System.Collections.Hashtable")), Hashtable)
            Me.CorrespondanceCSRIN_Status = CType(info.GetValue("CorrespondanceCSRIN_Status", Type.GetType("System.Collections.Hashtable")), Hashtable)
            Me.CorrespondanceCSRIN_TermDate = CType(info.GetValue("CorrespondanceCSRIN_TermDate", Type.GetType("System.Collections.Hashtable")), Hashtable)
            Me.CorrespondanceCSPartiels_FE = CType(info.GetValue("CorrespondanceCSPartiels_FE", Type.GetType("System.Collections.Hashtable")), Hashtable)
        Catch ex As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub
#End Region

#Region "Fonction d'annulation"
    ''' <summary>
    ''' Both phases run in a single transaction with one commit at the end, so a failure in phase 2
    ''' also undoes phase 1. The post-commit steps are the same as in clsAnnulReintegrationLD_CS.
    ''' </summary>
    Public Overrides Sub DoAnnulation()
        Dim oEquipment As SAPbobsCOM.CustomerEquipmentCards = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards), SAPbobsCOM.CustomerEquipmentCards)
        Dim oServiceContract As SAPbobsCOM.ServiceContracts = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts), SAPbobsCOM.ServiceContracts)
        Dim oSer As SAPbobsCOM.Recordset = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)

        SBOTools.AddLog("ReintegrationLD_FE_Annulation : Début", 3)

        SBOTools.StartTransaction()
        Try
        'Reinitialiser le lieu d'instalaltion
        SBOTools.AddLog("ReintegrationLD_FE_Annulation : Phase 1 annulation des réintégrations partielle", 3)
        Dim sKeyCS As String
        Dim sKeyEQP As String
        Dim ListIns As Collection
        ' Phase 1 leaves the contract status and type alone. It only gives each equipment card
        ' back its customer and re-adds that equipment as a line on the contract.
        For Each sKeyCS In CorrespondanceCSPartiels_FE.Keys
            SBOTools.AddLog("ReintegrationLD_FE_Annulation : Contrat " & sKeyCS, 3)
            If Not oServiceContract.GetByKey(CInt(sKeyCS)) Then
                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation("ReintegrationLD_FE_Annulation : Impossible d'acceder au contrat n°" & sKeyCS, False)
            End If

            ListIns = CType(CorrespondanceCSPartiels_FE(sKeyCS), Collection)
            For Each sKeyEQP In ListIns
                SBOTools.AddLog("ReintegrationLD_FE_Annulation : InsID " & sKeyEQP, 3)
                If Not oEquipment.GetByKey(CInt(sKeyEQP)) Then
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation("ReintegrationLD_FE_Annulation : Impossible d'acceder à l'équipement n°" & sKeyEQP, False)
                End If
                oEquipment.CustomerCode = oServiceContract.CustomerCode
                oEquipment.UserFields.Fields.Item("U_IXVINOR_AgenceInt").Value = ""
                If oEquipment.Update() <> 0 Then
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation("ReintegrationLD_FE_Annulation : Impossible de modifier l'équipement n°" & sKeyEQP & " : " & SBOcomp.GetLastErrorDescription(), False)
                End If

                ' A partial contract can still report lines, so a new line is appended before
                ' writing. Otherwise the values go into the current line, so existing lines are
                ' not overwritten.
                If oServiceContract.Lines.Count <> 0 Then oServiceContract.Lines.Add()

                oSer.DoQuery("SELECT InternalSN, ItemCode, ItemName, ItemGroup, manufSN,InsID FROM OINS WHERE InsID =" & CInt(sKeyEQP))
                If Not oSer.EoF Then
                    oServiceContract.Lines.ItemName = oSer.Fields.Item("ItemName").Value.ToString
                    oServiceContract.Lines.ItemCode = oSer.Fields.Item("ItemCode").Value.ToString
                    oServiceContract.Lines.ItemGroup = CInt(oSer.Fields.Item("ItemGroup").Value.ToString)
                    oServiceContract.Lines.InternalSerialNum = oSer.Fields.Item("InternalSN").Value.ToString
                    oServiceContract.Lines.ManufacturerSerialNum = oSer.Fields.Item("manufSN").Value.ToString
                End If
            Next
            If oServiceContract.Update() <> 0 Then
                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation("ReintegrationLD_FE_Annulation : Impossible de modifier le contrat n°" & sKeyCS & " : " & SBOcomp.GetLastErrorDescription(), False)
            End If
        Next

        'Reactiver les ventes
        'Reinitialiser le lieu d'instalaltion
        SBOTools.AddLog("ReintegrationLD_FE_Annulation : Phase 2 annulation des réintégrations totales", 3)
        Dim iCpt As Integer
        ' Phase 2 follows the same steps as clsAnnulReintegrationLD_CS.DoAnnulation: reactivate,
        ' reload, set the serial-number type, restore the equipment cards, and fill lines with a
        ' counter.
        For Each sKeyCS In CorrespondanceCSRIN_FE.Keys
            SBOTools.AddLog("ReintegrationLD_FE_Annulation : Contrat " & sKeyCS, 3)
            ReactiveCS(CInt(sKeyCS), CorrespondanceCSRIN_Status(sKeyCS), CorrespondanceCSRIN_TermDate(sKeyCS))

            If Not oServiceContract.GetByKey(CInt(sKeyCS)) Then
                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation("ReintegrationLD_FE_Annulation : Impossible d'acceder au contrat n°" & sKeyCS, False)
            End If
            oServiceContract.ContractType = BoContractTypes.ct_SerialNumber
            iCpt = 0
            ListIns = CType(CorrespondanceCSRIN_FE(sKeyCS), Collection)
            For Each sKeyEQP In ListIns
                SBOTools.AddLog("ReintegrationLD_FE_Annulation : InsID " & sKeyEQP, 3)
                If Not oEquipment.GetByKey(CInt(sKeyEQP)) Then
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation("ReintegrationLD_FE_Annulation : Impossible d'acceder à l'équipement n°" & sKeyEQP, False)
                End If
                oEquipment.CustomerCode = oServiceContract.CustomerCode
                oEquipment.UserFields.Fields.Item("U_IXVINOR_AgenceInt").Value = ""
                If oEquipment.Update() <> 0 Then
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation("ReintegrationLD_FE_Annulation : Impossible de modifier l'équipement n°" & sKeyEQP & " : " & SBOcomp.GetLastErrorDescription(), False)
                End If
                ' iCpt is reset for each contract, so only the first equipment of each contract
                ' reuses the current line.
                If iCpt <> 0 Then
                    oServiceContract.Lines.Add()
                End If
                iCpt += 1
                oSer.DoQuery("SELECT InternalSN, ItemCode, ItemName, ItemGroup, manufSN,InsID FROM OINS WHERE InsID =" & CInt(sKeyEQP))
                If Not oSer.EoF Then
                    oServiceContract.Lines.ItemName = oSer.Fields.Item("ItemName").Value.ToString
                    oServiceContract.Lines.ItemCode = oSer.Fields.Item("ItemCode").Value.ToString
                    oServiceContract.Lines.ItemGroup = CInt(oSer.Fields.Item("ItemGroup").Value.ToString)
                    oServiceContract.Lines.InternalSerialNum = oSer.Fields.Item("InternalSN").Value.ToString
                    oServiceContract.Lines.ManufacturerSerialNum = oSer.Fields.Item("manufSN").Value.ToString
                End If
            Next
            If oServiceContract.Update() <> 0 Then
                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation("ReintegrationLD_FE_Annulation : Impossible de modifier le contrat n°" & sKeyCS & " : " & SBOcomp.GetLastErrorDescription(), False)
            End If
        Next

        ' Marking the operation as undone inside the transaction means a failed commit or rollback
        ' also leaves it unmarked.
        Me.MarkAsUndone()
        SBOTools.EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
        Catch ex As Exception
            If SBOTools.InTransaction Then
                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
            Throw
        End Try
        ' Runs after the commit. If RemovePJ throws, the caller gets that exception directly
        ' rather than an ExceptionAnnulation.
        Me.RemovePJ()

        SBOTools.AddLog("ReintegrationLD_FE_Annulation : Correction des appels de service", 4)
        ' If this fails, the data is already committed, which is why the exception carries True.
        If Not SBOTools.CorrectServiceContractNextKey Then
            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            Throw New ExceptionAnnulation("La réintégration de(s) fiche(s) équipement(s) a(ont) été annulée(s), mais la correction des appels de service a échouée. Merci de contacter votre support.", True)
        End If

        SBOTools.AddLog("ReintegrationLD_FE_Annulation : réintégration annulée", 4)
    End Sub
#End Region

#Region "Fonction d'affichage"
    ''' <summary>
    ''' Lists fully reintegrated contracts first, then partial ones with their equipment cards. Each
    ''' section is added only when its hashtable has entries.
    ''' </summary>
    Overrides Function ToString() As String
        Dim sRtn As String = "Réintégration n°" & Me.NumOperation
        If Me.CorrespondanceCSRIN_FE.Count > 0 Then
            sRtn &= ControlChars.NewLine & "Totale pour le(s) contrat(s) "
            Dim sKeyCS As String
            For Each sKeyCS In Me.CorrespondanceCSRIN_FE.Keys
                sRtn &= sKeyCS & ", "
            Next
            sRtn = sRtn.Substring(0, sRtn.Length - 2) & "."
        End If
        If Me.CorrespondanceCSPartiels_FE.Count > 0 Then
            sRtn &= ControlChars.NewLine & "Partielle pour le(s) contrat(s) "
            Dim sKeyCS As String
            For Each sKeyCS In Me.CorrespondanceCSPartiels_FE.Keys
                ' For partial contract "20" with equipment "5" and "6", this loop produces "20 (FE
                ' 5, 6) ". The trailing ", " is cut and ") " is appended.
                sRtn &= sKeyCS & " (FE "
                Dim sKeyEquip As String
                For Each sKeyEquip In CType(Me.CorrespondanceCSPartiels_FE(sKeyCS), System.Collections.IEnumerable)
                    sRtn &= sKeyEquip & ", "
                Next
                sRtn = sRtn.Substring(0, sRtn.Length - 2) & ") "
            Next
        End If
        Return sRtn
    End Function
#End Region

End Class
