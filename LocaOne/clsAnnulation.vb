Imports System.Data.OleDb
Imports System.Runtime.Serialization
Imports System.IO
Imports System.Text
Imports System.Runtime.Serialization.Formatters.Soap
Imports LorriNo
Imports ObsaTix.Objets


''' <summary>
''' Base class for undo records. An operation calls SaveInfoFE and SaveInfoCS to snapshot each
''' equipment card and service contract before changing it, keeping the snapshots in InfosFEs and
''' InfosCSs and the ids in ColFE and ColCS, and records its event rows with AddLastEvtFE and
''' AddLastEvtCS. Save then serializes the whole object, subclass fields included, to SOAP XML and
''' stores it in a user table under a new NumOperation. FromXML rebuilds the concrete subclass,
''' whose DoAnnulation combines RestaureFEetCS, SupprimeCS, ReactiveCS and MarkAsUndone inside its
''' transaction. RemovePJ follows after the commit.
''' </summary>
<Serializable()> Public MustInherit Class clsAnnulation
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Eight-digit, zero-padded number assigned by Save. Rollback, MarkAsUndone, RemovePJ and
    ''' RemoveOperationFromActivity use it as the key into the undo tables and activities.
    ''' </summary>
    Public NumOperation As String
    ''' <summary>
    ''' Text that RemoveEvt writes into U_AnComm of each cancelled event. GetObjectData does not
    ''' write it, so it is not part of the stored XML.
    ''' </summary>
    Public AnnulationComment As String = ""
    ''' <summary>
    ''' Serialized with the record. Save stores it as an integer in U_Type, and RestoreInfoFE
    ''' branches on it to choose which optional fields it restores.
    ''' </summary>
    Protected TypeOperation As enTypeOperation
    ''' <summary>
    ''' Holds contract ids, each used as both key and value, so AddElements can skip duplicates with
    ''' Contains. Save writes one ElementsAnnule row per entry.
    ''' </summary>
    Protected ColCS As New Collection
    Protected ColFE As New Collection
    ''' <summary>
    ''' Maps an equipment card InsID (Integer) to its InfosFE snapshot. The first snapshot taken for
    ''' an id is the one that is kept.
    ''' </summary>
    Protected InfosFEs As New Hashtable
    ''' <summary>
    ''' Maps a ContractID to its InfosCS snapshot. ToString in the renewal subclasses checks keys
    ''' here to tell a modified contract from a created one.
    ''' </summary>
    Protected InfosCSs As New Hashtable
    ''' <summary>
    ''' Event codes captured by AddLastEvtFE. RemoveEvt flags each of them as cancelled.
    ''' </summary>
    Protected ColEvtFE As New Collection
    Protected ColEvtCS As New Collection
    Private ContractID_Annulation As String

#Region "XML API"

    ''' <summary>
    ''' SoapFormatter calls GetObjectData on the runtime type, so the keys a subclass adds after
    ''' MyBase.GetObjectData are part of the output. The stream bytes are then decoded as UTF-8
    ''' text.
    ''' </summary>
    Public Function ToXML() As String

        Dim stream As MemoryStream
        Dim formatter As SoapFormatter
        Dim buffer As String

        formatter = New SoapFormatter
        stream = New MemoryStream

        formatter.Serialize(stream, Me)
        buffer = Encoding.UTF8.GetString(stream.GetBuffer)
        Return buffer

    End Function

    ''' <summary>
    ''' Reverses ToXML. The formatter recreates the concrete subclass named in the XML and calls its
    ''' deserializing constructor, so the returned clsAnnulation can be any subclass and
    ''' DoAnnulation dispatches to that subclass.
    ''' </summary>
    Public Shared Function FromXML(ByVal sXML As String) As clsAnnulation

        Dim formatter As New SoapFormatter
        ' VB array bounds are inclusive, so the buffer has sXML.Length * 2 + 1 bytes. GetBytes
        ' fills it from index 0, and any bytes it does not write stay zero.
        Dim bytes(sXML.Length * 2) As Byte
        Dim stream As MemoryStream
        Dim e As clsAnnulation

        Encoding.UTF8.GetBytes(sXML, 0, sXML.Length, bytes, 0)
        stream = New MemoryStream(bytes)
        formatter.TypeFormat = Formatters.FormatterTypeStyle.XsdString
        e = formatter.Deserialize(stream)

        Return e

    End Function

    'API de serialisation
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData

        ' The key names here must match those read by the deserializing constructor. Subclasses
        ' call this first and then add their own keys, and SerializationInfo.AddValue throws on a
        ' repeated name, so a subclass cannot reuse any of these names. Exceptions are swallowed,
        ' so a failed AddValue leaves the keys after it unwritten.
        Try
            info.AddValue("NumOperation", Me.NumOperation)
            ' The enum is read back with GetString and Enum.Parse, which accepts either the member
            ' name or its numeric text.
            info.AddValue("TypeOperation", Me.TypeOperation)
            info.AddValue("ColCS", Me.ColCS)
            info.AddValue("ColFE", Me.ColFE)
            info.AddValue("InfosFEs", Me.InfosFEs)
            info.AddValue("InfosCSs", Me.InfosCSs)
            info.AddValue("ColEvtFE", Me.ColEvtFE)
            info.AddValue("ColEvtCS", Me.ColEvtCS)
        Catch ex As Exception

        End Try

    End Sub

    'API de deserialisation
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

        ' A missing key or a failed conversion jumps to the empty Catch. Every field read after
        ' that point keeps its initializer value, which is an empty collection or hashtable, so
        ' the order of the reads decides what survives from an older record.
        Try
            Dim enum1 As System.Runtime.Serialization.SerializationInfoEnumerator = info.GetEnumerator
            While enum1.MoveNext
            End While

            Me.NumOperation = info.GetString("NumOperation")
            ' TypeOperation still holds its default value here, but GetType on it still returns
            ' enTypeOperation, which is all Enum.Parse needs.
            Me.TypeOperation = [Enum].Parse(Me.TypeOperation.GetType, info.GetString("TypeOperation"))

            Me.ColCS = info.GetValue("ColCS", Me.ColCS.GetType)
            Me.ColFE = info.GetValue("ColFE", Me.ColFE.GetType)

            ' The hashtables are requested through their full type name. Their keys come back with
            ' the types they were stored with: Integer InsIDs and ContractIDs.
            Me.InfosFEs = info.GetValue("InfosFEs", Type.GetType("System.Collections.Hashtable"))
            Me.InfosCSs = info.GetValue("InfosCSs", Type.GetType("System.Collections.Hashtable"))

            Me.ColEvtCS = info.GetValue("ColEvtCS", Me.ColEvtCS.GetType)
            Me.ColEvtFE = info.GetValue("ColEvtFE", Me.ColEvtFE.GetType)

        Catch ex As Exception
        End Try

    End Sub

#End Region

#Region "Constructeur"
    ''' <summary>
    ''' Used when an operation starts a new record. Subclass parameterless constructors set
    ''' TypeOperation here.
    ''' </summary>
    Public Sub New()

    End Sub
#End Region

    ''' <summary>
    ''' Assigns NumOperation and writes the header row holding the XML. It then writes one
    ''' ElementsAnnule row per card and contract, and returns the number as an Integer.
    ''' </summary>
    Public Function Save() As Integer

        ' When the caller already has a transaction open, Save joins it and leaves commit or
        ' rollback to the caller.
        Dim UnderTransaction As Boolean = SBOTools.InTransaction
        Dim StrXML As String
        Dim userTable As SAPbobsCOM.UserTable
        Dim oRs As SAPbobsCOM.Recordset
        Dim ElementToSave As Object

        SBOTools.AddLog("Sauvegarde des infos d'annulation", 4)

        If Not UnderTransaction Then SBOTools.StartTransaction()

        oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        ' The cast makes MAX compare the ids as numbers, so "00000010" ranks above "00000009".
        oRs.DoQuery("Select Max(Cast(U_IdOperation as integer)) from [@IXVINOR_DataAnnulation]")

        If Not oRs.EoF Then
            ' Example: if the highest stored id is 41, NumOperation becomes "00000042".
            NumOperation = Format((oRs.Fields.Item(0).Value + 1), "00000000")
        Else
            NumOperation = "00000001"
        End If

        'Récupération de la table du dépôt et création de l'entrée
        StrXML = ToXML() 'Sauvegarde de la linkList dans la table

        ' ToXML runs after NumOperation is assigned, so the stored XML carries its own number.
        ' Code, Name and U_IdOperation all get that same value.
        userTable = SBOcomp.UserTables.Item("IXVINOR_DataAnnulation")
        userTable.Code = NumOperation
        userTable.Name = NumOperation
        userTable.UserFields.Fields.Item("U_IdOperation").Value = NumOperation
        ' Stored as integer text. For example, RenouvellementLD_BL is written as "230".
        userTable.UserFields.Fields.Item("U_Type").Value = CInt(Me.TypeOperation).ToString
        userTable.UserFields.Fields.Item("U_DateOperation").Value = Now ' Date du jour
        userTable.UserFields.Fields.Item("U_HeureOperation").Value = Now ' Heure de l'opération
        userTable.UserFields.Fields.Item("U_User").Value = SBOcomp.UserName ' Utilisateur
        userTable.UserFields.Fields.Item("U_Poste").Value = Environment.MachineName ' Poste de travail
        userTable.UserFields.Fields.Item("U_Version_XML").Value = "4.0.0.0" ' Version du programme
        userTable.UserFields.Fields.Item("U_DATA_XML").Value = StrXML

        ' A non-zero result from Add throws with the company's last error description.
        If userTable.Add() <> 0 Then
            Throw New Exception("SaveData (Infos annulations) : " & SBOcomp.GetLastErrorDescription)
        End If

        'Sauvegarde sur la table des elements annulés
        oRs.DoQuery("select max(cast(code as integer)) from [@IXVINOR_ElementsAnnule]")
        Dim i As Integer
        ' Row codes continue from the highest existing code. Example: if the highest code is 100,
        ' two equipment cards get 101 and 102, and the contracts continue at 103.
        If Not oRs.EoF Then
            i = oRs.Fields.Item(0).Value + 1
        Else
            i = 1
        End If

        ' Equipment cards are written with type 2 and contracts with type 1. All rows share this
        ' NumOperation.
        For Each ElementToSave In ColFE
            oRs.DoQuery("Insert Into [@IXVINOR_ElementsAnnule] (Code,Name,U_IdOperation,U_Type,U_IDElement) values('" & i.ToString & "', '" & i.ToString & "','" & NumOperation & "','" & CInt(enTypeElement.FicheEquipement).ToString & "',  '" & ElementToSave.ToString & "'  )")
            i += 1
        Next

        For Each ElementToSave In ColCS
            oRs.DoQuery("Insert Into [@IXVINOR_ElementsAnnule] (Code,Name,U_IdOperation,U_Type,U_IDElement) values('" & i.ToString & "', '" & i.ToString & "','" & NumOperation & "','" & CInt(enTypeElement.ContratDeService).ToString & "',  '" & ElementToSave.ToString & "'  )")
            i += 1
        Next

        ' Commits only when Save opened the transaction itself.
        If Not UnderTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

        ' CInt turns "00000042" into 42.
        Return CInt(NumOperation)

    End Function

    ''' <summary>
    ''' Deletes the header row and the element rows that Save wrote for this NumOperation. It opens
    ''' no transaction of its own, and it leaves the PJAnnulation rows in place.
    ''' </summary>
    Public Sub Rollback()

        Dim oRs As SAPbobsCOM.Recordset

        oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        oRs.DoQuery("Delete From [@IXVINOR_DataAnnulation] where U_IdOperation='" & NumOperation & "'")
        oRs.DoQuery("Delete From [@IXVINOR_ElementsAnnule] where U_IdOperation='" & NumOperation & "'")


    End Sub

    ''' <summary>
    ''' Duplicates are ignored because Contains checks the key, which is the id itself.
    ''' FichePartenaire has no case, so ids of that type are not recorded.
    ''' </summary>
    Public Sub AddElements(ByVal id As String, ByVal type As enTypeElement)

        Select Case type
            Case enTypeElement.ContratDeService
                If Not ColCS.Contains(id) Then
                    ColCS.Add(id, id)
                End If
            Case enTypeElement.FicheEquipement
                If Not ColFE.Contains(id) Then
                    ColFE.Add(id, id)
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Records the code of the newest equipment card event at the moment of the call. It first
    ''' looks for the newest event for this workstation (SQL host_name()) and SBO user, then falls
    ''' back to the whole table.
    ''' </summary>
    Public Sub AddLastEvtFE()
        Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        ' isnull turns "no rows" into -1, which tells the next line to fall back.
        oRs.DoQuery("select isnull(max(cast(code as integer)),-1) from [@IXVINOR_LocaOne_EvtFE] where u_computer=host_name() and u_user='" & StrClean(SBOcomp.UserName) & "'")
        ' Example: this user and host have no events, so -1 leads to the global maximum, say 587,
        ' which is recorded. An empty table gives 0, and 0 is still added to ColEvtFE.
        If oRs.EoF OrElse oRs.Fields.Item(0).Value = -1 Then oRs.DoQuery("select isnull(max(cast(code as integer)),0) from [@IXVINOR_LocaOne_EvtFE]")
        If Not oRs.EoF Then ColEvtFE.Add(oRs.Fields.Item(0).Value.ToString)
    End Sub

    ''' <summary>
    ''' Same lookup as AddLastEvtFE, but on the service contract event table, filling ColEvtCS.
    ''' </summary>
    Public Sub AddLastEvtCS()

        Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        oRs.DoQuery("select isnull(max(cast(code as integer)),-1) from [@IXVINOR_LocaOne_EvtCS] where u_computer=host_name() and u_user='" & StrClean(SBOcomp.UserName) & "'")
        If oRs.EoF OrElse oRs.Fields.Item(0).Value = -1 Then oRs.DoQuery("select isnull(max(cast(code as integer)),0) from [@IXVINOR_LocaOne_EvtCS]")
        If Not oRs.EoF Then ColEvtCS.Add(oRs.Fields.Item(0).Value.ToString)

    End Sub

    ''' <summary>
    ''' Event rows are kept and only flagged U_Annule='Y' with the comment. Called from
    ''' MarkAsUndone, so the flags share the caller's transaction.
    ''' </summary>
    Protected Sub RemoveEvt()
        Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim idEvt As String

        For Each idEvt In ColEvtFE
            oRs.DoQuery("Update [@IXVINOR_LocaOne_EvtFE] set U_Annule='Y', U_AnComm='" & StrClean(AnnulationComment) & "' where code='" & idEvt & "'")
        Next

        For Each idEvt In ColEvtCS
            oRs.DoQuery("Update [@IXVINOR_LocaOne_EvtCS] set U_Annule='Y', U_AnComm='" & StrClean(AnnulationComment) & "' where code='" & idEvt & "'")
        Next


    End Sub

    ''' <summary>
    ''' Registers a file attached during an operation, so that RemovePJ can later remove it. A
    ''' Nothing operation number means there is no undo record, and nothing is stored.
    ''' </summary>
    Public Shared Sub AddPieceJointes(ByVal pOperation As String, ByVal pIdElement As String, ByVal pTypeElement As enTypeElement, ByVal pFileName As String)

        Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim num As Integer


        If pOperation Is Nothing Then Exit Sub

        ' Example: if the highest code is 12, the row gets code 13. The type is stored as its
        ' integer, which RemovePJ maps to 1 for contract, 2 for equipment card and 3 for partner.
        oRs.DoQuery("select max(cast(code as integer)) from [@IXVINOR_PJAnnulation]")

        If Not oRs.EoF Then
            num = oRs.Fields.Item(0).Value + 1
        Else
            num = 1
        End If

        'Récupération de la table du dépôt et création de l'entrée
        oRs.DoQuery("Insert Into [@IXVINOR_PJAnnulation] (Code,Name,U_IdOperation,U_Type,U_FileName,U_IdElement) values('" & num.ToString & "', '" & num.ToString & "','" & pOperation & "','" & CInt(pTypeElement).ToString & "',  '" & StrClean(pFileName) & "' , '" & StrClean(pIdElement) & "'  )")

    End Sub

    ''' <summary>
    ''' For each registered file, builds a new attachment set for the element with every line except
    ''' that file, then points the element at the new set. For a partner, it clears the field
    ''' instead. Any failed Add or Update throws and stops the loop, leaving the remaining rows
    ''' unprocessed.
    ''' </summary>
    Protected Sub RemovePJ()

        Dim oSC As SAPbobsCOM.ServiceContracts
        Dim pjFE As SAPbobsCOM.Attachments2
        Dim pjLineFE As SAPbobsCOM.Attachments2_Lines
        Dim oBP As SAPbobsCOM.BusinessPartners

        Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)


        ' Descending type order handles partners (3) first, then equipment cards (2), then
        ' contracts (1).
        oRs.DoQuery("Select * from [@IXVINOR_PJANNULATION] where U_IDOperation='" & NumOperation & "' order by U_type desc")

        While Not oRs.EoF
            Select Case CInt(oRs.Fields.Item("U_Type").Value)

                ' Type 1 is a service contract.
                Case 1 'Suppression d'une PJ pour un contrat de service

                    oSC = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

                    If oSC.GetByKey(oRs.Fields.Item("U_IDELEMENT").Value) Then
                        pjFE = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oAttachments2)
                        Dim pjModele As SAPbobsCOM.Attachments2
                        pjModele = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oAttachments2)
                        pjLineFE = pjFE.Lines
                        ' An AttachmentEntry of 0 means there is no attachment set, so the
                        ' contract is skipped.
                        If oSC.AttachmentEntry <> Nothing Then
                            If pjModele.GetByKey(oSC.AttachmentEntry) Then
                                Dim pjLineModele As SAPbobsCOM.Attachments2_Lines
                                Dim i As Integer
                                pjLineModele = pjModele.Lines

                                Dim j As Integer = 0
                                ' j counts the copied lines. The first copied line fills the line
                                ' already present in the new Attachments2, and each later one
                                ' calls Lines.Add first. The line whose FileName equals U_FileName
                                ' is not copied; its file is deleted from the attachment folder,
                                ' and a failed delete is ignored.
                                For i = 0 To pjLineModele.Count - 1
                                    pjLineModele.SetCurrentLine(i)
                                    If Not pjLineModele.FileName = oRs.Fields.Item("U_FileName").Value Then
                                        If j <> 0 Then pjLineFE.Add()
                                        j += 1
                                        pjLineFE.FileName = pjLineModele.FileName
                                        pjLineFE.FileExtension = pjLineModele.FileExtension
                                        pjLineFE.SourcePath = pjLineModele.SourcePath
                                        Try
                                            ' Opening the target path for append creates the file
                                            ' if it is absent. So Override is Yes whenever the
                                            ' path can be opened for writing, and No when opening
                                            ' throws.
                                            Dim tempPJModele As New StreamWriter(SBOcomp.AttachMentPath & pjLineFE.FileName & "." & pjLineFE.FileExtension, True)
                                            tempPJModele.Close()
                                            pjLineFE.Override = SAPbobsCOM.BoYesNoEnum.tYES
                                        Catch ex As Exception
                                            pjLineFE.Override = SAPbobsCOM.BoYesNoEnum.tNO
                                        End Try
                                    Else
                                        Try
                                            File.Delete(SBOcomp.AttachMentPath & pjLineModele.FileName & "." & pjLineModele.FileExtension)
                                        Catch ex As Exception
                                        End Try


                                    End If
                                Next

                                ' When no line was copied, because the removed file was the only
                                ' one, the new set gets a placeholder line named annulationCS plus
                                ' the contract id, with extension txt.
                                If j = 0 Then
                                    ' If the placeholder is not in the attachment folder, an empty
                                    ' file is created at c:\ and used as the source path.
                                    If Not File.Exists(SBOcomp.AttachMentPath & "\annulationCS" & oSC.ContractID.ToString & ".txt") Then
                                        File.Create("c:\annulationCS" & oSC.ContractID.ToString & ".txt").Close()
                                        pjLineFE.FileName = "annulationCS" & oSC.ContractID.ToString
                                        pjLineFE.FileExtension = "txt"
                                        pjLineFE.SourcePath = "c:\"
                                    Else
                                        pjLineFE.FileName = "annulationCS" & oSC.ContractID.ToString
                                        pjLineFE.FileExtension = "txt"
                                        Try
                                            Dim tempPJModele As New StreamWriter(SBOcomp.AttachMentPath & pjLineFE.FileName & "." & pjLineFE.FileExtension, True)
                                            tempPJModele.Close()
                                            pjLineFE.Override = SAPbobsCOM.BoYesNoEnum.tYES
                                        Catch ex As Exception
                                            pjLineFE.Override = SAPbobsCOM.BoYesNoEnum.tNO
                                        End Try

                                        pjLineFE.SourcePath = SBOcomp.AttachMentPath
                                        Try
                                            Dim tempPJModele As New StreamWriter(SBOcomp.AttachMentPath & pjLineFE.FileName & "." & pjLineFE.FileExtension, True)
                                            tempPJModele.Close()
                                            pjLineFE.Override = SAPbobsCOM.BoYesNoEnum.tYES
                                        Catch ex As Exception
                                            pjLineFE.Override = SAPbobsCOM.BoYesNoEnum.tNO
                                        End Try

                                    End If

                                End If

                                ' GetNewObjectKey returns the key of the attachment set just
                                ' added. The contract is pointed at it, while the old set is left
                                ' as it is.
                                If pjFE.Add() = 0 Then
                                    oSC.AttachmentEntry = SBOcomp.GetNewObjectKey
                                    If oSC.Update() <> 0 Then
                                        Throw New Exception("Erreur a la suppression de la pièce jointe (" & SBOcomp.GetLastErrorDescription & ")")
                                    End If
                                Else
                                    Throw New Exception("Erreur a la suppression de la pièce jointe (" & SBOcomp.GetLastErrorDescription & ")")
                                End If

                            End If

                        End If
                    End If

                ' Type 2 is an equipment card. It takes the same steps as type 1, except that
                ' copied lines take the attachment folder as their source path and the placeholder
                ' is named annulationFE plus the id.
                Case 2 'Suppression d'une pièce jointe pour une FE

                    Dim oFEquipement As SAPbobsCOM.CustomerEquipmentCards
                    oFEquipement = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)

                    If oFEquipement.GetByKey(oRs.Fields.Item("U_IDELEMENT").Value) Then
                        pjFE = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oAttachments2)
                        Dim pjModele As SAPbobsCOM.Attachments2
                        pjModele = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oAttachments2)
                        pjLineFE = pjFE.Lines
                        ' An equipment card without an attachment set (entry 0) is skipped.
                        If oFEquipement.AttachmentEntry <> Nothing Then
                            If pjModele.GetByKey(oFEquipement.AttachmentEntry) Then
                                Dim pjLineModele As SAPbobsCOM.Attachments2_Lines
                                Dim i As Integer
                                pjLineModele = pjModele.Lines

                                Dim j As Integer = 0
                                For i = 0 To pjLineModele.Count - 1
                                    pjLineModele.SetCurrentLine(i)
                                    If Not pjLineModele.FileName = oRs.Fields.Item("U_FileName").Value Then
                                        If j <> 0 Then pjLineFE.Add()
                                        j += 1
                                        pjLineFE.FileName = pjLineModele.FileName
                                        pjLineFE.FileExtension = pjLineModele.FileExtension
                                        pjLineFE.SourcePath = SBOcomp.AttachMentPath
                                        Try
                                            Dim tempPJModele As New StreamWriter(SBOcomp.AttachMentPath & pjLineFE.FileName & "." & pjLineFE.FileExtension, True)
                                            tempPJModele.Close()
                                            pjLineFE.Override = SAPbobsCOM.BoYesNoEnum.tYES
                                        Catch ex As Exception
                                            pjLineFE.Override = SAPbobsCOM.BoYesNoEnum.tNO
                                        End Try
                                    Else
                                        Try
                                            File.Delete(SBOcomp.AttachMentPath & pjLineModele.FileName & "." & pjLineModele.FileExtension)
                                        Catch ex As Exception
                                        End Try


                                    End If
                                Next

                                If j = 0 Then
                                    If Not File.Exists(SBOcomp.AttachMentPath & "/annulationFE" & oRs.Fields.Item("U_IdElement").Value.ToString & ".txt") Then
                                        File.Create("c:\annulationFE" & oRs.Fields.Item("U_IdElement").Value.ToString & ".txt").Close()
                                        pjLineFE.FileName = "annulationFE" & oRs.Fields.Item("U_IdElement").Value.ToString
                                        pjLineFE.FileExtension = "txt"
                                        pjLineFE.SourcePath = "c:\"
                                    Else
                                        pjLineFE.FileName = "annulationFE" & oRs.Fields.Item("U_IdElement").Value.ToString
                                        pjLineFE.FileExtension = "txt"
                                        Try
                                            Dim tempPJModele As New StreamWriter(SBOcomp.AttachMentPath & pjLineFE.FileName & "." & pjLineFE.FileExtension, True)
                                            tempPJModele.Close()
                                            pjLineFE.Override = SAPbobsCOM.BoYesNoEnum.tYES
                                        Catch ex As Exception
                                            pjLineFE.Override = SAPbobsCOM.BoYesNoEnum.tNO
                                        End Try

                                        pjLineFE.SourcePath = SBOcomp.AttachMentPath

                                    End If

                                End If

                                ' The card is re-pointed to the new attachment set. The previous
                                ' set is not removed.
                                If pjFE.Add() = 0 Then
                                    oFEquipement.AttachmentEntry = SBOcomp.GetNewObjectKey
                                    If oFEquipement.Update() <> 0 Then
                                        Throw New Exception("Erreur a la suppression de la pièce jointe (" & SBOcomp.GetLastErrorDescription & ")")
                                    End If
                                Else
                                    Throw New Exception("Erreur a la suppression de la pièce jointe (" & SBOcomp.GetLastErrorDescription & ")")
                                End If

                            End If

                        End If
                    End If
                ' Type 3 is a business partner. The field is cleared only while it still equals
                ' the registered file name, so a value changed since then is kept.
                Case 3
                    oBP = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)

                    If oBP.GetByKey(oRs.Fields.Item("U_IdElement").Value.ToString) Then
                        If oBP.UserFields.Fields.Item("U_IXVINOR_AuthPrel").Value.ToString = oRs.Fields.Item("U_FileName").Value.ToString Then
                            oBP.UserFields.Fields.Item("U_IXVINOR_AuthPrel").Value = ""
                            If oBP.Update <> 0 Then
                                Throw New Exception("Erreur a la suppression de la pièce jointe (" & SBOcomp.GetLastErrorDescription & ")")
                            End If
                        End If
                    End If
            End Select

            ' Runs for every row whatever its type. It removes any c:\ placeholder created for
            ' this element id.
            If File.Exists("c:\annulationFE" & oRs.Fields.Item("U_IdElement").Value.ToString & ".txt") Then File.Delete("c:\annulationFE" & oRs.Fields.Item("U_IdElement").Value.ToString & ".txt")
            If File.Exists("c:\annulationCS" & oRs.Fields.Item("U_IdElement").Value.ToString & ".txt") Then File.Delete("c:\annulationCS" & oRs.Fields.Item("U_IdElement").Value.ToString & ".txt")
            ' Exceptions thrown above leave this row and the rest unprocessed.
            oRs.MoveNext()
        End While
    End Sub

    ''' <summary>
    ''' Returns the InsID of a placeholder card with ItemCode and serial "-". If none exists, it
    ''' first creates one, terminated and assigned to the internal customer from the params table. A
    ''' VB Static local in an instance method is kept per instance, so the lookup runs at most once
    ''' per object unless the creation throws.
    ''' </summary>
    Private Function GetEmptyFE() As Integer

        Static _EmptyFE As Integer = -1

        If _EmptyFE = -1 Then
            Dim oRs As SAPbobsCOM.Recordset
            Using oCompany As New SBOTools.DI.BusinessObjectManager(Nothing)

                oRs = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRs.DoQuery("SELECT InsID from OINS where ItemCode = '-' and InternalSN='-'")

                If oRs.EoF Then

                    Dim oFE As SAPbobsCOM.CustomerEquipmentCards = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)

                    oFE.ItemCode = "-"
                    oFE.ItemDescription = "NE PAS UTILISER"
                    oFE.InternalSerialNum = "-"
                    oFE.StatusOfSerialNumber = SAPbobsCOM.BoSerialNumberStatus.sns_Terminated
                    oFE.CustomerCode = SBOTools.GetSelect("SELECT U_ClientInt from [@IXVINOR_LOCAONE_PARAMS]")

                    If oFE.Add <> 0 Then Throw New Exception("Impossible de créer la fiche équipement '-' : " & SBOcomp.GetLastErrorDescription)

                    _EmptyFE = SBOcomp.GetNewObjectKey
                Else
                    _EmptyFE = oRs.Fields.Item(0).Value
                End If

            End Using
        End If

        Return _EmptyFE
    End Function

    ''' <summary>
    ''' Snapshots the card fields that operations change: the attachment address, agencies, status,
    ''' options, tariffs, deal, reason, and replacement links. RestoreInfoFE writes the same set
    ''' back.
    ''' </summary>
    Public Function GetInfoFE(ByVal pFE As SAPbobsCOM.CustomerEquipmentCards) As InfosFE

        Dim Infos As New InfosFE
        'Infos de l'adresse d'attachement
        Infos.CustomerCode = pFE.CustomerCode
        Infos.InstallLocation = pFE.InstallLocation
        Infos.Street = pFE.Street
        Infos.Block = pFE.Block
        Infos.County = pFE.County
        Infos.ZipCode = pFE.ZipCode
        Infos.City = pFE.City
        Infos.CountryCode = pFE.CountryCode
        Infos.StateCode = pFE.StateCode
        Infos.AgenceInt = pFE.UserFields.Fields.Item("U_IXVINOR_AgenceInt").Value
        Infos.Agence = pFE.UserFields.Fields.Item("U_IXVINOR_AGENCE").Value
        'partie Standard
        Infos.StatusOfSerialNumber = pFE.StatusOfSerialNumber
        Infos.U_STATUT_FIN = pFE.UserFields.Fields.Item("U_STATUT_FIN").Value
        Infos.HistoChantiers = pFE.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value

        'partie LocaOne
        Infos.Marche = pFE.UserFields.Fields.Item("U_Marche").Value

        'Options
        Infos.Cabine = pFE.UserFields.Fields.Item("U_CABINE").Value
        Infos.Ecoflex = pFE.UserFields.Fields.Item("U_ECOFLEX").Value
        Infos.AutresOptions = pFE.UserFields.Fields.Item("U_AUTRES_OPTIONS").Value
        Infos.DetailAutresOptions = pFE.UserFields.Fields.Item("U_AUTRES_OPT_TXT").Value

        'Tarif
        Infos.TarifsSpecial = pFE.UserFields.Fields.Item("U_TARIF_SPECIAL").Value
        Infos.DetailTarifsSpecial = pFE.UserFields.Fields.Item("U_TARIF_SPEC_TXT").Value

        Infos.ReplaceSN = pFE.ReplaceSN
        Infos.ReplacedBySN = pFE.ReplacedBySN

        Infos.DEAL = pFE.UserFields.Fields.Item("U_IXVINOR_DEAL").Value
        Infos.RemplacerPar = pFE.UserFields.Fields.Item("U_IXVINOR_RemplPar").Value
        Infos.MotifPrl = pFE.UserFields.Fields.Item("U_IXVINOR_MotifPrl").Value

        Return Infos
    End Function

    ''' <summary>
    ''' Writes a snapshot back onto a loaded card without saving it; the caller runs Update. Fields
    ''' holding "###NO-DATA###" are skipped. Address and standard fields are always restored;
    ''' options and tariffs only for activation types; deal, reason and replacement links only for
    ''' renewal types.
    ''' </summary>
    Public Sub RestoreInfoFE(ByVal pFE As SAPbobsCOM.CustomerEquipmentCards, ByVal pInfosFE As InfosFE)

        'Informations d'adresse d'attachement

        pFE.CustomerCode = pInfosFE.CustomerCode
        pFE.InstallLocation = pInfosFE.InstallLocation
        pFE.Street = pInfosFE.Street
        pFE.Block = pInfosFE.Block
        pFE.County = pInfosFE.County
        pFE.ZipCode = pInfosFE.ZipCode
        pFE.City = pInfosFE.City
        pFE.CountryCode = pInfosFE.CountryCode
        pFE.StateCode = pInfosFE.StateCode
        pFE.UserFields.Fields.Item("U_IXVINOR_AgenceInt").Value = pInfosFE.AgenceInt
        pFE.UserFields.Fields.Item("U_IXVINOR_AGENCE").Value = pInfosFE.Agence

        'Informations Standard LocaOne

        pFE.StatusOfSerialNumber = pInfosFE.StatusOfSerialNumber
        pFE.UserFields.Fields.Item("U_STATUT_FIN").Value = pInfosFE.U_STATUT_FIN
        pFE.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value = pInfosFE.HistoChantiers
        ' The sentinel leaves U_MARCHE as it is, and an empty string sets it to null.
        If pInfosFE.Marche <> "###NO-DATA###" Then
            If pInfosFE.Marche <> "" Then
                pFE.UserFields.Fields.Item("U_MARCHE").Value = pInfosFE.Marche
            Else
                pFE.UserFields.Fields.Item("U_MARCHE").SetNullValue()
            End If

        End If

        Select Case Me.TypeOperation
            Case enTypeOperation.MiseEnServiceCD, enTypeOperation.MiseEnServiceCE_CS, enTypeOperation.MiseEnServiceCE_FE, enTypeOperation.MiseEnServiceLD_BL, enTypeOperation.MiseEnServiceLD_FE
                If pInfosFE.Cabine <> "###NO-DATA###" Then pFE.UserFields.Fields.Item("U_CABINE").Value = pInfosFE.Cabine
                If pInfosFE.Ecoflex <> "###NO-DATA###" Then pFE.UserFields.Fields.Item("U_ECOFLEX").Value = pInfosFE.Ecoflex
                If pInfosFE.AutresOptions <> "###NO-DATA###" Then pFE.UserFields.Fields.Item("U_AUTRES_OPTIONS").Value = pInfosFE.AutresOptions
                If pInfosFE.DetailAutresOptions <> "###NO-DATA###" Then pFE.UserFields.Fields.Item("U_AUTRES_OPT_TXT").Value = pInfosFE.DetailAutresOptions
                If pInfosFE.TarifsSpecial <> "###NO-DATA###" Then pFE.UserFields.Fields.Item("U_TARIF_SPECIAL").Value = pInfosFE.TarifsSpecial
                If pInfosFE.DetailTarifsSpecial <> "###NO-DATA###" Then pFE.UserFields.Fields.Item("U_TARIF_SPEC_TXT").Value = pInfosFE.DetailTarifsSpecial
            Case enTypeOperation.RenouvellementLD_BL, enTypeOperation.RenouvellementLD_FE, enTypeOperation.RenouvellementLD_CS
                If pInfosFE.DEAL <> "###NO-DATA###" Then pFE.UserFields.Fields.Item("U_IXVINOR_DEAL").Value = pInfosFE.DEAL
                If pInfosFE.MotifPrl <> "###NO-DATA###" Then pFE.UserFields.Fields.Item("U_IXVINOR_MotifPrl").Value = pInfosFE.MotifPrl

                ' A RemplacerPar of 0 sets the field to null, and any other value is written as
                ' is.
                If pInfosFE.RemplacerPar <> "###NO-DATA###" Then
                    If pInfosFE.RemplacerPar <> 0 Then
                        pFE.UserFields.Fields.Item("U_IXVINOR_Remplpar").Value = pInfosFE.RemplacerPar
                    Else
                        pFE.UserFields.Fields.Item("U_IXVINOR_Remplpar").SetNullValue()
                    End If
                End If

                ' -1 leaves the link alone. Example: snapshot 0 while the card points to 57 sets
                ' the link to the placeholder card from GetEmptyFE; snapshot 57 while the card
                ' points to 63 sets 57; equal values are left unchanged.
                If pInfosFE.ReplacedBySN <> -1 Then

                    If pInfosFE.ReplacedBySN = 0 AndAlso pFE.ReplacedBySN <> 0 Then
                        pFE.ReplacedBySN = GetEmptyFE()
                    ElseIf pInfosFE.ReplacedBySN <> pFE.ReplacedBySN Then
                        pFE.ReplacedBySN = pInfosFE.ReplacedBySN
                    End If
                End If
                ' Same rule as ReplacedBySN, applied to ReplaceSN.
                If pInfosFE.ReplaceSN <> -1 Then

                    If pInfosFE.ReplaceSN = 0 AndAlso pFE.ReplaceSN <> 0 Then
                        pFE.ReplaceSN = GetEmptyFE()
                    ElseIf pInfosFE.ReplaceSN <> pFE.ReplaceSN Then
                        pFE.ReplaceSN = pInfosFE.ReplaceSN
                    End If
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Snapshots the contract's customer, end and termination dates, initial and contract end
    ''' fields, status, remarks, history and description. RestoreInfoCS writes the same set back.
    ''' </summary>
    Public Function GetInfoCS(ByVal pCS As SAPbobsCOM.ServiceContracts) As InfosCS

        Dim Infos As New InfosCS

        Infos.CustomerCode = pCS.CustomerCode
        Infos.EndDate = pCS.EndDate
        Infos.TerminationDate = pCS.TerminationDate

        Infos.FinInit = pCS.UserFields.Fields.Item("U_IXVINOR_FININIT").Value
        Infos.FinCtr = pCS.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value
        Infos.Status = pCS.Status
        Infos.Remarks = pCS.Remarks

        Infos.Histo = pCS.UserFields.Fields.Item("U_IXVINOR_HISTO").Value
        Infos.Description = pCS.Description

        Return Infos
    End Function

    ''' <summary>
    ''' A Nothing snapshot changes nothing. Remarks, Histo and Description are written only when
    ''' present, so a snapshot without them keeps the contract's current values.
    ''' </summary>
    Public Sub RestoreInfoCS(ByVal pCS As SAPbobsCOM.ServiceContracts, ByVal pInfosCS As InfosCS)

        If pInfosCS IsNot Nothing Then
            pCS.CustomerCode = pInfosCS.CustomerCode
            pCS.EndDate = pInfosCS.EndDate
            pCS.TerminationDate = pInfosCS.TerminationDate

            ' Each line gets the header's restored end and termination dates, so the lines match
            ' the contract.
            For i As Integer = 0 To pCS.Lines.Count - 1
                pCS.Lines.SetCurrentLine(i)
                pCS.Lines.EndDate = pInfosCS.EndDate
                pCS.Lines.TerminationDate = pInfosCS.TerminationDate
            Next

            pCS.UserFields.Fields.Item("U_IXVINOR_FININIT").Value = pInfosCS.FinInit
            pCS.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = pInfosCS.FinCtr
            pCS.Status = pInfosCS.Status
            If pInfosCS.Remarks IsNot Nothing Then pCS.Remarks = pInfosCS.Remarks
            If pInfosCS.Histo IsNot Nothing Then pCS.UserFields.Fields.Item("U_IXVINOR_HISTO").Value = pInfosCS.Histo
            If pInfosCS.Description IsNot Nothing Then pCS.Description = pInfosCS.Description

        End If
    End Sub

    ''' <summary>
    ''' Only the first call for an InsID is kept, so the snapshot shows the card before the
    ''' operation's first change. The id is also added to ColFE.
    ''' </summary>
    Public Sub SaveInfoFE(ByVal pInsID As Integer, ByVal pFE As SAPbobsCOM.CustomerEquipmentCards)
        If Not InfosFEs.ContainsKey(pInsID) Then
            InfosFEs.Add(pInsID, GetInfoFE(pFE))
            AddElements(pInsID, enTypeElement.FicheEquipement)
        End If
    End Sub

    ''' <summary>
    ''' Only the first snapshot per ContractID is kept, and the id is also added to ColCS.
    ''' </summary>
    Public Sub SaveInfoCS(ByVal pCS As SAPbobsCOM.ServiceContracts)
        If Not InfosCSs.ContainsKey(pCS.ContractID) Then
            InfosCSs.Add(pCS.ContractID, GetInfoCS(pCS))
            AddElements(pCS.ContractID, enTypeElement.ContratDeService)
        End If
    End Sub


    ''' <summary>
    ''' Unlinks all cards, then the contracts not listed in colBackupLinkServiceContract. It
    ''' restores the cards, then the contracts, and finally relinks everything it unlinked. Each
    ''' failure throws ExceptionAnnulation with False and leaves rollback to the caller's
    ''' transaction.
    ''' </summary>
    Public Sub RestaureFEetCS(Optional ByVal pAnnStr As String = "Annulation Mise en service")

        Dim FEtoRemove As New Collection
        Dim FEtoRemoveStr As New Collection
        Dim idCS As Integer
        Dim idFE As Integer
        Dim Entry As DictionaryEntry
        Dim fe As SAPbobsCOM.CustomerEquipmentCards
        Dim cs As SAPbobsCOM.ServiceContracts
        Dim e As String = pAnnStr & " : Restauration des FE et CS"

        SBOTools.AddLog(e & " : Restauration des FE et CS", 4)
        SBOTools.AddLog(e & " : Délinkage des FE", 4)
        For Each Entry In InfosFEs
            idFE = Entry.Key

            SBOTools.AddLog(e & " : Délinkage de la FE " & idFE.ToString, 5)

            If Not SBOTools.UnLinkCustomerEquipmentCard(idFE) Then
                Throw New ExceptionAnnulation("Erreur lors du délinkage de la FE " & idFE.ToString & " : " & SBOTools.LastErrorString, False)
            End If
            FEtoRemove.Add(idFE)
        Next

        SBOTools.AddLog(e & " : Délinkage des CS encore linkés", 4)

        For Each Entry In InfosCSs
            idCS = Entry.Key

            ' Contracts already in the backup link list are neither unlinked nor relinked here.
            If Not SBOTools.colBackupLinkServiceContract.Contains(idCS.ToString) Then
                SBOTools.AddLog(e & " : Délinkage du CS " & idCS.ToString, 5)

                If Not SBOTools.UnLinkServiceContract(CStr(idCS)) Then
                    Throw New ExceptionAnnulation("Erreur lors du délinkage du CS " & idCS.ToString & " : " & SBOTools.LastErrorString, False)
                End If
                ' Collects the contract ids that the last loop must relink.
                FEtoRemoveStr.Add(idCS)
            End If
        Next

        SBOTools.AddLog(e & " : Restauration des FE", 4)

        For Each Entry In InfosFEs
            idFE = Entry.Key

            SBOTools.AddLog(e & " : Restauration de la FE " & idFE.ToString, 5)

            fe = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            ' The snapshot is applied to whatever this GetByKey loaded; its result is not checked.
            fe.GetByKey(idFE)

            RestoreInfoFE(fe, Entry.Value)

            If fe.Update <> 0 Then
                Throw New ExceptionAnnulation("Erreur lors de la restauration des informations de la FE " & idFE.ToString & " : " & SBOcomp.GetLastErrorDescription, False)
            End If
        Next

        SBOTools.AddLog(e & " : Restauration des CS", 4)

        For Each Entry In InfosCSs
            idCS = Entry.Key

            SBOTools.AddLog(e & " : Restauration du CS " & idCS.ToString, 5)

            cs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            cs.GetByKey(idCS)
            RestoreInfoCS(cs, Entry.Value)

            If cs.Update <> 0 Then
                Throw New ExceptionAnnulation("Erreur lors de la restauration des informations du CS " & idCS.ToString & " : " & SBOcomp.GetLastErrorDescription, False)
            End If
        Next

        SBOTools.AddLog(e & " : Relinkage des FE", 4)

        For Each idFE In FEtoRemove
            SBOTools.AddLog(e & " : Relinkage de la FE " & idFE.ToString, 5)

            If Not SBOTools.ReLinkCustomerEquipmentCard(idFE) Then
                Throw New ExceptionAnnulation("Erreur lors du relinkage de la FE " & idFE.ToString & " : " & SBOTools.LastErrorString, False)
            End If
        Next

        SBOTools.AddLog(e & " : Relinkage des CS", 4)

        For Each idCS In FEtoRemoveStr

            SBOTools.AddLog(e & " : Relinkage du CS " & idCS.ToString, 5)

            If Not SBOTools.ReLinkServiceContract(CStr(idCS)) Then
                Throw New ExceptionAnnulation("Erreur lors du relinkage du CS " & idCS.ToString & " : " & SBOTools.LastErrorString, False)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Flags the header row and the recorded events as cancelled. Subclasses call it inside their
    ''' transaction, so the flags commit or roll back with the data.
    ''' </summary>
    Protected Sub MarkAsUndone()
        Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        oRs.DoQuery("Update [@IXVINOR_DataAnnulation] set U_Annule='Y' where U_IdOperation='" & NumOperation & "'")

        RemoveEvt()
    End Sub

    ''' <summary>
    ''' Unlinks the contract, then either terminates it today with pRemarks (Term True) or puts it
    ''' back to draft with exDateDeb and exDateFin. Lines get the header dates. After Update, the
    ''' status is re-read from OCTR, and a mismatch throws.
    ''' </summary>
    Public Sub SupprimeCS(ByVal pContractID As Integer, Optional ByVal pAnnStr As String = "", Optional ByVal pRemarks As String = "", Optional ByVal Term As Boolean = True, Optional ByVal exDateDeb As Date = #12:00:00 AM#, Optional ByVal exDateFin As Date = #12:00:00 AM#)

        Dim oSC As SAPbobsCOM.ServiceContracts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim i As Integer

        If Not SBOTools.UnLinkServiceContract(CStr(pContractID)) Then Throw New ExceptionAnnulation(pAnnStr & " : Suppression du CS " & pContractID.ToString & " : Une erreur s'est produite lors du délinkage du CS " & pContractID.ToString & " : " & SBOcomp.GetLastErrorDescription, False)
        ' Removing the id from the backup list means that a later RestaureFEetCS no longer skips
        ' this contract.
        If SBOTools.colBackupLinkServiceContract.Contains(CStr(pContractID)) Then SBOTools.colBackupLinkServiceContract.Remove(CStr(pContractID))

        oSC.GetByKey(pContractID)

        If (Term) Then
            oSC.Status = SAPbobsCOM.BoSvcContractStatus.scs_Terminated
            oSC.TerminationDate = Now
            oSC.EndDate = Now
            oSC.Remarks = pRemarks

            ' Example: a contract starting tomorrow and terminated today would end before it
            ' starts, so its start is moved to today.
            If oSC.EndDate < oSC.StartDate Then oSC.StartDate = oSC.EndDate
        Else

            oSC.Status = SAPbobsCOM.BoSvcContractStatus.scs_Draft
            oSC.StartDate = exDateDeb
            oSC.EndDate = exDateFin
            oSC.TerminationDate = Nothing
        End If

        For i = 0 To oSC.Lines.Count - 1
            oSC.Lines.SetCurrentLine(i)
            oSC.Lines.EndDate = oSC.EndDate
            oSC.Lines.TerminationDate = oSC.TerminationDate
            oSC.Lines.StartDate = oSC.StartDate
        Next

        If oSC.Update <> 0 Then Throw New ExceptionAnnulation(pAnnStr & " : Une erreur s'est produite lors de la clôture du CS " & pContractID.ToString & " : " & SBOcomp.GetLastErrorDescription, False)

        'On vérifie que le CS est bien clos
        If Term Then
            ' 'T' is the stored code for terminated, and 'D' below is the code for draft.
            oRs.DoQuery("Select 1 from OCTR where ContractID=" & pContractID.ToString & " and Status='T'")
            If oRs.EoF Then Throw New ExceptionAnnulation("Une erreur s'est produite lors de la clôture du CS " & pContractID.ToString & " : le CS n'a pas été clôturé", False)
        Else
            oRs.DoQuery("Select 1 from OCTR where ContractID=" & pContractID.ToString & " and Status='D'")
            If oRs.EoF Then Throw New ExceptionAnnulation("Une erreur s'est produite lors de la clôture du CS " & pContractID.ToString & " : le CS n'a pas été clôturé", False)
        End If


    End Sub

    ''' <summary>
    ''' Sets the status and termination date on the header and every line, saves, then reloads to
    ''' check. Omitted arguments pass the enum value 0 and the date #12:00:00 AM#.
    ''' </summary>
    Public Sub ReactiveCS(ByVal pContractID As Integer, Optional ByVal status As SAPbobsCOM.BoSvcContractStatus = Nothing, Optional ByVal TermDate As Date = Nothing)

        Dim oSC As SAPbobsCOM.ServiceContracts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        Dim i As Integer

        oSC.GetByKey(pContractID)

        oSC.Status = status
        oSC.TerminationDate = TermDate
        For i = 0 To oSC.Lines.Count - 1
            oSC.Lines.SetCurrentLine(i)
            oSC.Lines.TerminationDate = TermDate
        Next


        If oSC.Update <> 0 Then Throw New ExceptionAnnulation("Une erreur s'est produite lors de la réactivation du CS " & pContractID.ToString & " : " & SBOcomp.GetLastErrorDescription, False)

        'On verifie que le CS est bien réactive
        oSC.GetByKey(pContractID)
        ' Throws only when neither the status nor the termination date matches what was written.
        If oSC.Status <> status AndAlso oSC.TerminationDate <> TermDate Then Throw New ExceptionAnnulation("Une erreur s'est produite lors de la réactivation du CS " & pContractID.ToString & " : le CS n'a pas été réactivé", False)

    End Sub

    ''' <summary>
    ''' Clears the operation number and type fields on every activity tagged with this NumOperation.
    ''' NumOperation is compared as a number, unquoted. A failed Update throws mid-loop.
    ''' </summary>
    Public Sub RemoveOperationFromActivity()
        Dim oContact As SAPbobsCOM.Contacts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContacts)
        Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim idActivity As Integer

        oRs.DoQuery("SELECT ClgCode FROM OCLG WHERE U_IXVINOR_LOCAONE_OPNUM=" & NumOperation.ToString)

        While Not oRs.EoF
            idActivity = oRs.Fields.Item(0).Value

            If oContact.GetByKey(idActivity) Then
                oContact.UserFields.Fields.Item("U_IXVINOR_LOCAONE_OPNUM").Value = ""
                oContact.UserFields.Fields.Item("U_IXVINOR_LOCAONE_OPTYP").Value = ""

                If oContact.Update() <> 0 Then Throw New Exception("RemoveOperationFromActivity : Echec de la mise à jour de l'activité N°" & idActivity & " : " & SBOcomp.GetLastErrorDescription)
            End If

            oRs.MoveNext()
        End While

        ' Releases the COM recordset once all tagged activities have been processed.
        Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
    End Sub

    ''' <summary>
    ''' Each subclass performs its own undo here, normally inside a transaction that ends with
    ''' MarkAsUndone.
    ''' </summary>
    Public MustOverride Sub DoAnnulation()
    ''' <summary>
    ''' Subclasses give the description of the undo record.
    ''' </summary>
    Public MustOverride Overrides Function ToString() As String

    'Types d'éléments potentiellements annulables
    Public Enum enTypeElement
        ''' <summary>
        ''' These values are stored in U_Type of the ElementsAnnule and PJAnnulation rows.
        ''' RemovePJ's cases 1, 2 and 3 use the same numbers.
        ''' </summary>
        ContratDeService = 1
        FicheEquipement = 2
        FichePartenaire = 3
    End Enum

    'Types d'annulations
    Public Enum enTypeOperation
        ''' <summary>
        ''' Save stores these values as integers in U_Type, so rows saved earlier depend on each
        ''' value staying the same.
        ''' </summary>
        MiseEnServiceCD = 10
        MiseEnServiceLD_BL = 20
        MiseEnServiceLD_FE = 30
        MiseEnServiceCE_FE = 40
        MiseEnServiceCE_CS = 50
        TransfertLD_CS = 60
        TransfertCE_CS = 65
        TransfertLD_FE = 70
        TransfertCG_CS = 80
        TransfertCG_FE = 90
        Echange = 100
        Gel = 110
        Degel = 120
        RuptureLD = 130
        RuptureCE = 140
        ProlongationLD = 150
        ProlongationCE = 160
        ReintegrationCS = 170
        ReintegrationFE = 180
        Destruction = 190
        Rachat = 200
        FinContratCD = 210
        DemandeLocP = 220
        RenouvellementLD_BL = 230
        RenouvellementLD_FE = 240
        RenouvellementLD_CS = 245
        DemandeRestitution = 250
        Transfert_Depot = 260
    End Enum

End Class
