#Region "Imports"

Imports ObsaTix
Imports LorriNo

#End Region

Partial Module frmAssistantTransfert

#Region "Méthodes"

    ''' <summary>
    ''' Transfers the equipment card selected in gSelection to the customer and site entered on the
    ''' form, inside one DI API transaction. Each service contract linked to the card is unlinked. A
    ''' contract holding only this card is moved to the new customer. A contract shared with other
    ''' cards is copied when still running, and the other cards are relinked to the original by
    ''' hand. The card is then updated and relinked to the collected contracts. For
    ''' non-IXVINOR_FAssTRFW forms the linked quotes are reworked. Every step is recorded in oFE so
    ''' it can be undone, and oFE.Save runs before the commit.
    ''' </summary>
    Public Sub frmAssistantTransfert_DoValidationFE(ByVal pFormUID As String)
        Dim LeContractID As Integer
        ' Contract IDs found in CTR1 for the card. They are collected first because oRecordSet is
        ' reused for other queries inside the loop that walks them.
        Dim objListeLeContractID As New Collection
        Dim LeContratmodele As Integer
        ' Item code and serial pairs of the other cards on the shared contract being processed. It
        ' is cleared for each contract and read again when those cards are relinked by hand.
        Dim colInsID As New Collection
        ' Contracts to which the card is relinked after frmAssistantTransfert_majFE. It holds
        ' sole-card contracts and the copies made from shared contracts, but never the shared
        ' originals.
        Dim colListeDeFE As New Collection
        Dim RefDevis As String = ""
        Dim StrSelect As String
        Dim UpdateDevis As String = ""

        ' Keyed by contract ID string. True means relink with ReLinkServiceContract, False means
        ' add a serial-number line by hand. Copies are always added with False.
        Dim colContractIDAndCardCode As New Collection

        Dim oRecordSet As SAPbobsCOM.Recordset
        Dim oRecordSet_Bis As SAPbobsCOM.Recordset

        Dim oredoax As SAPbobsCOM.ServiceContracts
        Dim oredconserv As SAPbobsCOM.ServiceContracts

        Dim oFE As Object

        ' Pairs of contract codes added in sequence, original then copy, for each copied contract
        ' whose quote number is longer than one character. After the commit, their quotes are
        ' reopened for checking.
        Dim colListeSelectionMD As New Collection
        Dim colListeAncienCTR As New Collection

        Dim oForm As SAPbouiCOM.Form
        Dim oItems As SAPbouiCOM.Items
        Dim oGrid As SAPbouiCOM.Grid

        Dim LaFE As Integer
        Dim I As Integer

        Dim NewStructBackup As structBackupFE

        Dim NombreDeJours As Integer

        Dim CardCode As String

        Dim StructBackupLinkCustomerEquipmentCard As SBOTools.structBackupLinkCustomerEquipmentCard

        Dim L As Integer

        ' Set as soon as any linked contract also holds other cards. It is passed to
        ' QuotationSuperUpdate.
        Dim SaleQT As Boolean = False

        ' Set when the market chosen on the form differs from the market read from a linked quote
        ' before the quote is rewritten.
        Dim MAJMarcheDevis As Boolean = False
        Dim MarchetDevis As String

        ' The form type selects which object records the operation for undo. IXVINOR_FAssTRFW
        ' forms also use warranty contracts and shift contract dates.
        If SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssTRFW" Then
            oFE = New clsAnnulTransfertCG_FE
        Else
            oFE = New clsAnnulTransfertLD_FE
        End If

        Try
            SBOTools.AddLog("frmAssistantTransfert_DoValidationFE", LogLevel.Trace)
            oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecordSet_Bis = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oredoax = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            oredconserv = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

            oForm = SBOforms.Item(pFormUID)
            oItems = oForm.Items
            oGrid = oItems.Item("gSelection").Specific

            ' Column 0 of the first selected row, in row order, is the card's InsID. A non-numeric
            ' value fails the Integer conversion and ends in the Catch before any transaction
            ' starts.
            LaFE = oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))

            oFE.IdFE = LaFE.ToString

            ' This check runs before StartTransaction, so leaving here has nothing to roll back.
            If checkServicesCallsOnFE(LaFE.ToString) Then
                SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Validation impossible, un appel de service existe sur cette FE", LogLevel.Info)
                SBOapp.MessageBox("Validation impossible, un appel de service existe sur cette FE")
                Exit Sub
            End If

            SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" & LaFE.ToString, LogLevel.Trace)

            ' From here on, every failure path calls EndTransaction with wf_RollBack before Exit
            ' Sub. The Catch rolls back only when SBOTools.InTransaction still reports an open
            ' transaction.
            SBOTools.StartTransaction()

            'Recup infos
            If oForm.TypeEx = "IXVINOR_FAssTRFW" Then
                ' The model contract is recorded as AncienContractId. It is later passed to
                ' frmAssistantTransfert_majFE and UpdateDevisModeleContractID, and is compared
                ' with contract codes when quotes are reopened.
                LeContratmodele = GetCSWarantyFromFE(LaFE)
            Else
                LeContratmodele = GetCSLocFromFE(LaFE)
            End If

            oFE.AncienContractId = LeContratmodele.ToString

            'Récupère le contrat associé & le délink pour le lier au contrat merdique
            oFE.AddElements(LaFE, clsAnnulation.enTypeElement.FicheEquipement)
            ' The card and every contract that lists it are registered with oFE before anything
            ' changes.
            oRecordSet.DoQuery("SELECT ContractID FROM CTR1 WHERE InsID=" & LaFE.ToString)
            While Not oRecordSet.EoF
                oFE.AddElements(oRecordSet.Fields.Item("ContractID").Value, clsAnnulation.enTypeElement.ContratDeService)
                objListeLeContractID.Add(oRecordSet.Fields.Item("ContractID").Value)
                oRecordSet.MoveNext()
            End While

            For Each LeContractID In objListeLeContractID

                SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" & LaFE.ToString & ", ContractID=" & LeContractID.ToString, LogLevel.Debug)

                ' This query finds the other cards on the same contract. No row means the contract
                ' covers only the card being transferred.
                oRecordSet.DoQuery("SELECT InsID, ItemCode, InternalSN FROM CTR1 INNER JOIN OCTR ON CTR1.ContractID=OCTR.ContractID WHERE OCTR.ContractID=" & LeContractID.ToString & " AND InsID<>" & LaFE.ToString)

                If oRecordSet.EoF Then
                    SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" & LaFE.ToString & ", ContractID=" & LeContractID.ToString & " : le contrat ne contient que cette FE", LogLevel.Trace)
                    ' A sole-card contract keeps its lines and is relinked automatically later.
                    colContractIDAndCardCode.Add(True, LeContractID.ToString)

                    ' Only warranty transfers move the contract so that it starts on tDateDeb,
                    ' keeping its length in days. For example, a contract running from day D to
                    ' day D+364 and a new start S gives an end of S+364. The lines get the same
                    ' dates.
                    If oForm.TypeEx = "IXVINOR_FAssTRFW" Then
                        If oredoax.GetByKey(LeContractID) Then
                            oFE.ancienneDate = oredoax.StartDate
                            NombreDeJours = DateDiff(DateInterval.Day, oredoax.StartDate, oredoax.EndDate)
                            oredoax.StartDate = SBOTools.DStr2Date(oItems.Item("tDateDeb").Specific.Value)
                            oredoax.EndDate = DateAdd(DateInterval.Day, NombreDeJours, oredoax.StartDate)
                            For I = 0 To (oredoax.Lines.Count - 1)
                                oredoax.Lines.SetCurrentLine(I)
                                oredoax.Lines.StartDate = oredoax.StartDate
                                oredoax.Lines.EndDate = oredoax.EndDate
                            Next I
                            SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" & LaFE.ToString & ", ContractID=" & LeContractID.ToString & " : Mise à jour du client du contrat (nouveau client=" & oredoax.CustomerCode & ")", LogLevel.Debug)
                            If oredoax.Update <> 0 Then
                                SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_DoValidationFE : Erreur lors de la modification du contrat " & LeContractID.ToString & " : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Info)
                                Exit Sub
                            End If
                            SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" & LaFE.ToString & ", ContractID=" & LeContractID.ToString & " : Mise à jour réussie.", LogLevel.Debug)
                        Else
                            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_DoValidationFE : Erreur lors de la modification du contrat : contrat " & LeContractID.ToString & " inaccessible.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Info)
                            Exit Sub
                        End If
                    End If

                    ' The unlink runs before GetByKey, so the reload below sees the contract as
                    ' the unlink left it.
                    If Not SBOTools.UnLinkServiceContract(CStr(LeContractID)) Then
                        SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_DoValidationFE : Erreur lors du délinkage du contrat " & LeContractID.ToString & " : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Info)
                        Exit Sub
                    End If

                    If oredoax.GetByKey(LeContractID) Then
                        'On enrigistre les infos du contrat de service
                        oFE.SaveInfoCS(oredoax)
                        ' CardCode keeps the previous customer before CustomerCode is overwritten.
                        ' The event row below stores it as U_Libelle3, next to the new customer in
                        ' U_Libelle4.
                        CardCode = oredoax.CustomerCode
                        oFE.Client = CardCode

                        'Modif info contrat service
                        oredoax.CustomerCode = CType(oForm.DataSources.UserDataSources.Item("CardCode"), SAPbouiCOM.UserDataSource).Value.ToString.Trim
                        oredoax.Remarks = CType(oItems.Item("Nom").Specific, SAPbouiCOM.EditText).Value.ToString
                        SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" & LaFE.ToString & ", ContractID=" & LeContractID.ToString & " : Mise à jour du client du contrat (nouveau client=" & oredoax.CustomerCode & ")", LogLevel.Debug)
                        If oredoax.Update <> 0 Then
                            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_DoValidationFE : Erreur lors de la modification du contrat " & LeContractID.ToString & " : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Info)
                            Exit Sub
                        End If
                        SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" & LaFE.ToString & ", ContractID=" & LeContractID.ToString & " : Mise à jour réussie.", LogLevel.Debug)

                        AddHistoCtr(LeContractID)
                    Else
                        SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_DoValidationFE : Erreur lors de la modification du contrat : contrat " & LeContractID.ToString & " inaccessible.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Info)
                        Exit Sub
                    End If

                    SBOTools.AddLog("frmAssistantTransfert_DoValidationCS : Création d'un événement dans IXVINOR_LOCAONE_EVTCS", LogLevel.Trace)

                    Dim ReqBD As String

                    ' The INSERT ... SELECT over the event table returns exactly one row because
                    ' max is an aggregate. The new code is the highest numeric code plus one, for
                    ' example 41 becomes 42. An empty table gives max null, so coalesce yields
                    ' '0'. Name repeats the code.
                    ReqBD = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & LeContractID.ToString & ", "

                    ReqBD &= "'" & StrClean(CType(oForm.DataSources.UserDataSources.Item("CardCode"), SAPbouiCOM.UserDataSource).Value.ToString.Trim) & "', "

                    ' Creation date as yyyyMMdd and time as HHmm, for example 14:05 becomes 1405.
                    ' U_Date1 below is the transfer date typed on the form.
                    ReqBD &= "'" & Format(Date.Now, "yyyyMMdd") & "',"

                    ReqBD &= "'" & Format(Date.Now, "HHmm") & "',"

                    ReqBD &= "2,"   'Nature 2 = Transfert FE

                    ReqBD &= "'" & Format(CType(CType(oForm.DataSources.UserDataSources.Item("DateTRF"), SAPbouiCOM.UserDataSource).Value, Date), "yyyyMMdd") & "',"

                    ReqBD &= "'',"

                    ReqBD &= "'',"

                    ReqBD &= "'" & StrClean(CardCode) & "',"

                    ReqBD &= "'" & StrClean(CType(oForm.DataSources.UserDataSources.Item("CardCode"), SAPbouiCOM.UserDataSource).Value.ToString.Trim) & "',"

                    ReqBD &= "'" & StrClean(SBOcomp.UserName) & "',"

                    ReqBD &= "'" & StrClean(My.Computer.Name) & "'"

                    ReqBD &= " FROM [@IXVINOR_LOCAONE_EVTCS]"

                    SBOTools.AddLog("frmAssistantTransfert_DoValidationCS : " & ReqBD, LogLevel.Detail)

                    oRecordSet.DoQuery(ReqBD)

                    ' This is called right after the insert, which is the last event row written.
                    oFE.AddLastEvtCS()

                    colListeDeFE.Add(LeContractID)
                Else
                    colContractIDAndCardCode.Add(False, LeContractID.ToString)
                    SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" & LaFE.ToString & ", ContractID=" & LeContractID.ToString & " : le contrat contient d'autres FE", LogLevel.Trace)
                    ' The card shares this contract with others. The original contract keeps those
                    ' cards, and the card being moved only goes to a copy.
                    SaleQT = True

                    colInsID.Clear()

                    Do Until oRecordSet.EoF

                        oFE.AddElements(oRecordSet.Fields.Item("InsId").Value.ToString, clsAnnulation.enTypeElement.FicheEquipement)

                        SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" + LaFE.ToString + ", ContractID=" + LeContractID.ToString + " : le contrat contient aussi la FE correspondant à " + oRecordSet.Fields.Item("ItemCode").Value + " / " + oRecordSet.Fields.Item("InternalSN").Value, LogLevel.Debug)

                        ' Resetting the structure clears both fields before each row fills them.
                        NewStructBackup = Nothing
                        NewStructBackup.ItemCode = CStr(oRecordSet.Fields.Item("ItemCode").Value)
                        NewStructBackup.Serial = CStr(oRecordSet.Fields.Item("InternalSN").Value)

                        colInsID.Add(NewStructBackup)
                        oRecordSet.MoveNext()
                    Loop

                    ' The contract is unlinked before it is reloaded. The other cards were saved
                    ' in colInsID first because they are added back by hand further down.
                    If Not SBOTools.UnLinkServiceContract(CStr(LeContractID)) Then
                        SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_DoValidationFE : Erreur lors du délinkage du contrat " & LeContractID.ToString & " : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Info)
                        Exit Sub
                    End If

                    If oredoax.GetByKey(LeContractID) Then
                        'On enrigistre les infos du contrat de service
                        oFE.SaveInfoCS(oredoax)
                        CardCode = oredoax.CustomerCode
                        oFE.Client = CardCode

                        'Si la date de fin est dans le futur alors dupliquer le contrat
                        If oredoax.EndDate >= Date.Now Then
                            SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" & LaFE.ToString & ", ContractID=" & LeContractID.ToString & " : Copie du contrat", LogLevel.Debug)

                            ' The copy is first added as a serial-number contract with a single
                            ' line on the serial 'NE PAS UTILISER'. Its end date is set to its
                            ' start date plus one day.
                            oredconserv = SBOTools.CopyServiceContracts(oredoax)
                            oredconserv.Remarks = CType(oItems.Item("Nom").Specific, SAPbouiCOM.EditText).Value.ToString
                            oredconserv.EndDate = DateAdd(DateInterval.Day, 1, oredconserv.StartDate)
                            oredconserv.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber

                            ' The card with serial 'NE PAS UTILISER' must exist in OINS. Its
                            ' Customer column becomes the copy's customer until the update further
                            ' down sets the form's customer.
                            oRecordSet.DoQuery("select * from OINS where InternalSN='NE PAS UTILISER'")
                            If oRecordSet.EoF Then
                                SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_DoValidationFE : Impossible de créer le nouveau contrat : Numéro de série 'NE PAS UTILISER' introuvable.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Info)
                                Exit Sub
                            End If

                            oredconserv.Lines.ItemCode = "ZTRFLOCA1"
                            oredconserv.Lines.InternalSerialNum = "NE PAS UTILISER"
                            oredconserv.Lines.StartDate = oredconserv.StartDate
                            oredconserv.Lines.EndDate = DateAdd(DateInterval.Day, 1, oredconserv.StartDate)

                            oredconserv.CustomerCode = oRecordSet.Fields.Item("Customer").Value.ToString

                            If oredconserv.Add = 0 Then
                                ' GetNewObjectKey gives the new contract's key. It is recorded as
                                ' NewContractId and as an element of the operation, and it is
                                ' reused below for the history, the lists and the copied contract
                                ' row.
                                oFE.NewContractId = SBOcomp.GetNewObjectKey
                                oFE.AddElements(SBOcomp.GetNewObjectKey, clsAnnulation.enTypeElement.ContratDeService)
                                SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" & LaFE.ToString & ", ContractID=" & LeContractID.ToString & " : Copie du contrat : Création avec modifications réussie", LogLevel.Debug)

                                ' The copy is reloaded to receive the second round of changes
                                ' through Update.
                                If Not oredconserv.GetByKey(SBOcomp.GetNewObjectKey) Then
                                    SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_DoValidationFE : Impossible de retrouver le contrat que l'on vient de créer: " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Info)
                                    Exit Sub
                                End If

                                SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" & LaFE.ToString & ", ContractID=" & LeContractID.ToString & " : Copie du contrat : CopyInfosOfCS", LogLevel.Debug)
                                ' Only a regular-type contract gets back the original end date.
                                ' Any other service type keeps the start-plus-one-day end set
                                ' before Add.
                                If oredoax.ServiceType = SAPbobsCOM.BoServiceTypes.st_Regular Then
                                    oredconserv.EndDate = oredoax.EndDate
                                End If

                                ' For warranty transfers the copy's span is kept but moved to
                                ' start on tDateDeb, as for the sole-card case above.
                                If oForm.TypeEx = "IXVINOR_FAssTRFW" Then
                                    NombreDeJours = DateDiff(DateInterval.Day, oredconserv.StartDate, oredconserv.EndDate)
                                    oredconserv.StartDate = SBOTools.DStr2Date(oItems.Item("tDateDeb").Specific.Value)
                                    oredconserv.EndDate = DateAdd(DateInterval.Day, NombreDeJours, oredconserv.StartDate)
                                End If

                                ' The copy is switched to item-group type. Every line gets
                                ' SBOTools.oItemGroupsDeLink and the contract dates.
                                oredconserv.ContractType = SAPbobsCOM.BoContractTypes.ct_ItemGroup

                                For I = 0 To (oredconserv.Lines.Count - 1)
                                    oredconserv.Lines.SetCurrentLine(I)
                                    oredconserv.Lines.ItemGroup = SBOTools.oItemGroupsDeLink
                                    oredconserv.Lines.StartDate = oredconserv.StartDate
                                    oredconserv.Lines.EndDate = oredconserv.EndDate
                                Next I

                                oredconserv.CustomerCode = CType(oForm.DataSources.UserDataSources.Item("CardCode"), SAPbouiCOM.UserDataSource).Value.ToString.Trim

                                If oredconserv.Update = 0 Then
                                    SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" & LaFE.ToString & ", ContractID=" & LeContractID.ToString & " : Copie du contrat : CopyInfosOfCS : Update réussi.", LogLevel.Debug)

                                    AddHistoCtr(oFE.NewContractId)

                                    ' After the update, every line of the copy loses its item,
                                    ' serial and card columns. Lines numbered above 1 are deleted,
                                    ' so the card is attached later by the manual relink.
                                    oRecordSet.DoQuery("Update CTR1 set ManufSN=null, InternalSN=null, ItemCode=Null,ItemName=null,InsId=null WHERE ContractID=" & oredconserv.ContractID.ToString)
                                    oRecordSet.DoQuery("DELETE FROM CTR1 WHERE ContractID=" & oredconserv.ContractID.ToString & " and Line>1")

                                    'Ajout du N° de la copie dans la liste des CS
                                    colListeDeFE.Add(SBOcomp.GetNewObjectKey)
                                    'Flag la copie du CS comme non à relinker automatiquement
                                    colContractIDAndCardCode.Add(False, SBOcomp.GetNewObjectKey)

                                    'On recherche si ce contrat est lié à un devis
                                    oRecordSet.DoQuery("SELECT * FROM [@IXVINOR_CONTRATSERVICE] WHERE Code=" & LeContractID.ToString)
                                    If Not oRecordSet.EoF Then
                                        'On stocke l'ancien num de devis dans une collection de clés
                                        If oRecordSet.Fields.Item("U_NumDevis").Value.ToString.Length > 1 Then
                                            colListeSelectionMD.Add(LeContractID.ToString)
                                            colListeSelectionMD.Add(SBOcomp.GetNewObjectKey.ToString)
                                        End If

                                        'On crée le nouveau
                                        StrSelect = "INSERT INTO [@IXVINOR_CONTRATSERVICE] ([Code] ,[Name] ,[U_NumDevis] ,[U_FrequQte] ,[U_FrequUnite] ,[U_TypeDoc] ,[U_JourGen] ,[U_Souche]) VALUES ("
                                        StrSelect &= "'" & SBOcomp.GetNewObjectKey.ToString & "','" & SBOcomp.GetNewObjectKey.ToString & "','" & StrClean(oRecordSet.Fields.Item("U_NumDevis").Value.ToString) & "'"
                                        StrSelect &= "," & oRecordSet.Fields.Item("U_FrequQte").Value.ToString & ",'" & oRecordSet.Fields.Item("U_FrequUnite").Value.ToString & "','" & oRecordSet.Fields.Item("U_TypeDoc").Value.ToString
                                        StrSelect &= "'," & oRecordSet.Fields.Item("U_JourGen").Value.ToString & ",'" & oRecordSet.Fields.Item("U_Souche").Value.ToString & "')"
                                        SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" & LaFE.ToString & ", ContractID=" & LeContractID.ToString & " : " & StrSelect, LogLevel.Detail)
                                        oRecordSet.DoQuery(StrSelect)
                                    End If

                                    SBOTools.AddLog("frmAssistantTransfert_DoValidationCS : Création d'un événement dans IXVINOR_LOCAONE_EVTCS", LogLevel.Trace)
                                    Dim ReqBD As String
                                    ' This is the same event insert as for a sole-card contract,
                                    ' here against the copy's ID. The previous customer is in
                                    ' CardCode.
                                    ReqBD = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & oFE.NewContractId.ToString & ", "
                                    ReqBD &= "'" & StrClean(CType(oForm.DataSources.UserDataSources.Item("CardCode"), SAPbouiCOM.UserDataSource).Value.ToString.Trim) & "', "
                                    ReqBD &= "'" & Format(Date.Now, "yyyyMMdd") & "',"
                                    ReqBD &= "'" & Format(Date.Now, "HHmm") & "',"
                                    ReqBD &= "2,"   'Nature 2 = Transfert FE
                                    ReqBD &= "'" & Format(CType(CType(oForm.DataSources.UserDataSources.Item("DateTRF"), SAPbouiCOM.UserDataSource).Value, Date), "yyyyMMdd") & "',"
                                    ReqBD &= "'',"
                                    ReqBD &= "'',"
                                    ReqBD &= "'" & StrClean(CardCode) & "',"
                                    ReqBD &= "'" & StrClean(CType(oForm.DataSources.UserDataSources.Item("CardCode"), SAPbouiCOM.UserDataSource).Value.ToString.Trim) & "',"
                                    ReqBD &= "'" & StrClean(SBOcomp.UserName) & "',"
                                    ReqBD &= "'" & StrClean(My.Computer.Name) & "'"
                                    ReqBD &= " FROM [@IXVINOR_LOCAONE_EVTCS]"
                                    SBOTools.AddLog("frmAssistantTransfert_DoValidationCS : " & ReqBD, LogLevel.Detail)
                                    oRecordSet.DoQuery(ReqBD)

                                    oFE.AddLastEvtCS()

                                Else
                                    SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_DoValidationFE : La modification du nouveau contrat a échouée : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    ' The copy object is written to a file before the rollback.
                                    ' The same happens when Add fails below.
                                    oredconserv.SaveToFile("c:\dbg_cnt2.txt")
                                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Info)
                                    Exit Sub
                                End If
                            Else
                                SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_DoValidationFE : La création du nouveau contrat a échouée : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                oredconserv.SaveToFile("c:\dbg_cnt2.txt")
                                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Info)
                                Exit Sub
                            End If
                        Else
                            ' With the copy skipped, the card gets no contract from this shared
                            ' original. The other cards are still relinked below.
                            SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" & LaFE.ToString & ", ContractID=" & LeContractID.ToString & " : le contrat n'a pas été copié car sa date de fin est dans le passé", LogLevel.Debug)
                        End If
                    Else
                        SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_DoValidationFE : Erreur lors de la modification du contrat : Contrat " & LeContractID.ToString & " inaccessible.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Info)
                        Exit Sub
                    End If

                    SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" & LaFE.ToString & ", ContractID=" & LeContractID.ToString & " : Relinkage manuel", LogLevel.Debug)

                    ' The original is set to serial-number type. Each saved card fills the current
                    ' line if its ItemCode is empty, otherwise a new line is added, and takes the
                    ' contract dates.
                    oredoax.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber
                    'Relinker toute fiches équipement à la main(merdique)
                    For Each NewStructBackup In colInsID
                        If oredoax.Lines.ItemCode <> "" Then oredoax.Lines.Add()
                        oredoax.Lines.ItemCode = NewStructBackup.ItemCode
                        oredoax.Lines.InternalSerialNum = NewStructBackup.Serial
                        oredoax.Lines.StartDate = oredoax.StartDate
                        oredoax.Lines.EndDate = oredoax.EndDate
                    Next

                    If oredoax.Update <> 0 Then
                        SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_DoValidationFE : Le relinkage manuel du contrat a échoué : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Info)
                        Exit Sub
                    End If

                    ' Collection.Remove by key throws when no backup entry exists for this
                    ' contract. The Catch then rolls back.
                    SBOTools.colBackupLinkServiceContract.Remove(CStr(LeContractID))

                    SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" & LaFE.ToString & ", ContractID=" & LeContractID.ToString & " : Relinkage manuel Ok", LogLevel.Debug)
                    AddHistoCtr(LeContractID)
                End If
            Next

            ' The card itself is updated before the relink loop. A failure is reported through
            ' SBOTools.LastErrorString.
            If Not frmAssistantTransfert_majFE(pFormUID, LaFE, LeContratmodele, oFE) Then
                SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_DoValidationFE : La modification de la FE a échouée : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Info)
                Exit Sub
            End If

            SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Relinkage de la FE", LogLevel.Debug)
            'Update des infos de la fiche équipement + Relinkage
            oRecordSet.DoQuery("SELECT ItemCode, InternalSN FROM OINS WHERE InsID=" & LaFE.ToString)
            If Not oRecordSet.EoF Then
                'Relinkage
                For Each LeContractID In colListeDeFE
                    ' The Collection's default item returns the flag stored for this contract ID.
                    If colContractIDAndCardCode(LeContractID.ToString) Then
                        SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Relinkage auto du contrat " & LeContractID.ToString, LogLevel.Debug)
                        If Not SBOTools.ReLinkServiceContract(LeContractID.ToString) Then
                            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_DoValidationFE : Le relinkage automatique du contrat " & LeContractID.ToString & " a échoué : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Info)
                            Exit Sub
                        End If
                    Else
                        SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Relinkage manuel de la FE au contrat " & LeContractID.ToString, LogLevel.Debug)
                        If oredoax.GetByKey(LeContractID) Then
                            ' Copies the alert text and alert date from the form onto the
                            ' contract's row, whether or not the line update below succeeds.
                            oRecordSet_Bis.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_AlerteTxt='" & StrClean(SBOTools.GetValEditText(pFormUID, "tAlerteTex")) & "' , U_AlerteDate='" & StrClean(SBOTools.GetValEditText(pFormUID, "tAlerteDat")) & "' where Code='" & LeContractID.ToString & "'")
                            ' A manual relink needs the item-group type set on copies. A contract
                            ' of any other type ends the transfer with a rollback that is only
                            ' logged, with no status bar message.
                            If oredoax.ContractType = SAPbobsCOM.BoContractTypes.ct_ItemGroup Then
                                oredoax.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber

                                If oredoax.Lines.ItemCode <> "" Then oredoax.Lines.Add()
                                oredoax.Lines.ItemCode = oRecordSet.Fields.Item("ItemCode").Value
                                oredoax.Lines.InternalSerialNum = oRecordSet.Fields.Item("InternalSN").Value

                                If oredoax.Update <> 0 Then
                                    SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_DoValidationFE : Le relinkage manuel de la FE avec le contrat " & LeContractID.ToString & " a échoué : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Info)
                                    Exit Sub
                                Else
                                    ' Contains is checked first here, so a contract without a
                                    ' backup entry is tolerated.
                                    If SBOTools.colBackupLinkServiceContract.Contains(CStr(LeContractID)) Then SBOTools.colBackupLinkServiceContract.Remove(CStr(LeContractID))
                                    AddHistoCtr(LeContractID)
                                End If
                            Else
                                SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Relinkage de la FE au contrat " & LeContractID.ToString & " : ce contrat n'est pas/plus en type groupe d'article", LogLevel.All)
                                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Info)
                                Exit Sub
                            End If
                        Else
                            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_DoValidationFE : Erreur lors de la modification du contrat : contrat " & LeContractID.ToString & " inaccessible.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Info)
                            Exit Sub
                        End If
                    End If
                Next
            Else
                SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_DoValidationFE : Erreur lors de la modification de la FE " & LaFE.ToString & " : FE inaccessible.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Info)
                Exit Sub
            End If

            SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Nettoyage de colBackupLinkCustomerEquipmentCard", LogLevel.Debug)

            ' The loop runs from the end down to 1, so removing an entry does not shift entries
            ' still to be visited. Only the last matching entry is removed because of Exit For.
            For L = SBOTools.colBackupLinkCustomerEquipmentCard.Count To 1 Step -1

                StructBackupLinkCustomerEquipmentCard = SBOTools.colBackupLinkCustomerEquipmentCard.Item(L)

                If StructBackupLinkCustomerEquipmentCard.InsID = LaFE Then
                    SBOTools.colBackupLinkCustomerEquipmentCard.Remove(L)
                    Exit For
                End If
            Next

            ' Warranty transfers skip all quote handling.
            If oForm.TypeEx <> "IXVINOR_FAssTRFW" Then
                SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Modification du devis", LogLevel.Trace)
                ' This query runs after the relinks, so it returns the contracts now linked to the
                ' card that carry a quote number.
                oRecordSet.DoQuery("SELECT Code, U_NUMDEVIS FROM [@IXVINOR_CONTRATSERVICE] WHERE Code IN (SELECT ContractID FROM CTR1 WHERE InsId=" & LaFE.ToString & ") AND U_NUMDEVIS<>'' AND U_NUMDEVIS IS NOT NULL")
                Do While Not oRecordSet.EoF
                    SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Modification du devis : Contrat #" & oRecordSet.Fields.Item("Code").Value.ToString, LogLevel.Debug)

                    oFE.AncienDevis = oRecordSet.Fields.Item("U_NumDevis").Value.ToString
                    RefDevis = oRecordSet.Fields.Item("U_NUMDEVIS").Value
                    ' The quote's market is read before the UPDATE below overwrites it, so
                    ' MAJMarcheDevis compares against the old value.
                    MarchetDevis = SBOTools.GetSelect("Select U_Marche from OQUT where DocNum = '" & StrClean(RefDevis.ToString) & "'")
                    ' oRecordSet_Bis is used so that oRecordSet stays on the contract row being
                    ' looped over.
                    oRecordSet_Bis.DoQuery("select Address2, U_IXVINOR_Chantier,CardCode, ShipToCode, U_DEP_LIV, U_MARCHE from OQUT where DocNum='" & StrClean(RefDevis.ToString) & "'")

                    Dim infosDevis As New Hashtable
                    ' When the quote is not found, an empty table is still assigned to
                    ' oFE.InfosDevis.
                    If Not oRecordSet_Bis.EoF Then
                        infosDevis.Add("Address2", oRecordSet_Bis.Fields.Item(0).Value.ToString)
                        infosDevis.Add("U_IXVINOR_Chantier", oRecordSet_Bis.Fields.Item(1).Value.ToString)
                        infosDevis.Add("CardCode", oRecordSet_Bis.Fields.Item(2).Value.ToString)
                        infosDevis.Add("ShipToCode", oRecordSet_Bis.Fields.Item(3).Value.ToString)
                        infosDevis.Add("U_DEP_LIV", oRecordSet_Bis.Fields.Item(4).Value.ToString)
                        infosDevis.Add("U_MARCHE", oRecordSet_Bis.Fields.Item(5).Value.ToString)
                    End If
                    oFE.InfosDevis = infosDevis

                    ' The call returns the number of the quote to use from now on, which may
                    ' differ from RefDevis. An empty string means failure and leads to a rollback.
                    ' SaleQT tells it whether the card came from a shared contract.
                    UpdateDevis = SBOTools.QuotationSuperUpdate(RefDevis, CType(oForm.DataSources.UserDataSources.Item("CardCode"), SAPbouiCOM.UserDataSource).Value, True, True, SBOTools.GetValComboBox(pFormUID, "cAgence"), "U_IXVINOR_Chantier", SBOTools.GetValEditText(pFormUID, "Nom"), GetSoucheDevisModele("U_Souche"), True, SaleQT, "U_DEP_LIV", SBOTools.GetValEditText(pFormUID, "DepLiv"))
                    If UpdateDevis = "" Then
                        SBOTools.SetStatusBarMessage("LocaOne : Erreur lors de la modification du devis associé : " & SBOTools.LastErrorSource & " : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Info)
                        Exit Sub
                    Else
                        If Not UpdateQuotationLineChantierByDocNum(UpdateDevis) Then
                            SBOTools.SetStatusBarMessage("LocaOne : Erreur lors de la modification du devis associé : " & SBOTools.LastErrorSource & " : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Info)
                            Exit Sub
                        End If
                    End If

                    ' When the quote number changed, the contract row is pointed at the new one.
                    If UpdateDevis <> RefDevis Then oRecordSet_Bis.DoQuery("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS=" & StrClean(UpdateDevis) & " WHERE Code=" & oRecordSet.Fields.Item("Code").Value.ToString)

                    ' The quote that is now in force receives the market chosen on the form.
                    oRecordSet_Bis.DoQuery("UPDATE OQUT SET U_MARCHE='" & StrClean(SBOTools.GetValComboBox(pFormUID, "cMarche")) & "' WHERE DocNum=" & StrClean(UpdateDevis))

                    If SBOTools.GetValComboBox(pFormUID, "cMarche") <> MarchetDevis Then
                        MAJMarcheDevis = True
                    End If
                    oRecordSet.MoveNext()
                Loop
            End If

            ' The operation record is saved inside the transaction. Its number goes to
            ' frmAssistantTransfert_NumOp and UpdateActivity.
            frmAssistantTransfert_NumOp = oFE.Save
            UpdateActivity(pFormUID, frmAssistantTransfert_NumOp)

            ' Everything after the commit runs outside the transaction. An exception from here on
            ' reaches the Catch, which finds no open transaction and rolls nothing back.
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, LogLevel.Info)

            ' RefDevis and UpdateDevis hold only the values from the last pass of the quote loop.
            ' Each test below depends on that last quote.
            UpdateDevisModeleContractID(LeContratmodele)
            'Suppression ancien devis
            If UpdateDevis <> "" AndAlso UpdateDevis <> RefDevis Then
                SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Devis " & RefDevis & " devenu " & UpdateDevis, LogLevel.Trace)
                ' When no contract row refers to the old quote any more, the quote is closed.
                ' Otherwise it is kept.
                oRecordSet_Bis.DoQuery("Select 1 from [@IXVINOR_CONTRATSERVICE] where U_NumDevis='" & StrClean(RefDevis.ToString) & "'") 'si le devis n'existe plus dans la table de contrat de service alors il n'est plus lié à un contrat et on peut le clore
                If oRecordSet_Bis.EoF Then
                    SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Cloture du devis " & RefDevis, LogLevel.Trace)
                    frmDevis.CloseDevis(RefDevis)
                Else
                    SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Devis " & RefDevis & " conservé", LogLevel.Trace)
                End If
                'demande à l'utilisateur de modifier le devis dupliqué ainsi que l'ancien
                SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Demande à l'utilisateur de modifier le devis dupliqué ainsi que l'ancien", LogLevel.Trace)
                ' colListeSelectionMD holds entries only when a shared contract with a quote
                ' number was copied.
                If colListeSelectionMD.Count > 0 Then
                    SBOapp.MessageBox("Le transfert de la fiche équipement a généré un nouveau devis modèle. Veuillez vérifier le contenu du nouveau devis, ainsi que celui de l'ancien.")
                    If MAJMarcheDevis Then
                        SBOapp.MessageBox("Le transfert de la fiche équipement a été effectué sur un marché différent. Veuillez vérifier les prix du nouveau devis modèle.")
                    End If

                    'Met à jour le devis crée par l'annulation.
                    For Each CodeContrat As String In colListeSelectionMD
                        oRecordSet.DoQuery("SELECT Code, U_NUMDEVIS FROM [@IXVINOR_CONTRATSERVICE] WHERE Code='" & CodeContrat.ToString & "' AND U_NUMDEVIS<>'' AND U_NUMDEVIS IS NOT NULL")
                        If Not oRecordSet.EoF Then
                            ' The entry matching the model contract has its quote closed,
                            ' duplicated and replaced on the contract by the duplicate, which is
                            ' then opened for update. The other entries open their current quote.
                            If LeContratmodele.ToString = oRecordSet.Fields.Item(0).Value.ToString Then
                                'fermeture du devis initial
                                frmDevis.CloseDevis(oRecordSet.Fields.Item(1).Value.ToString)
                                'duplication du devis initial clos
                                Dim DevisDuplicInit As String = SBOTools.DuplicateClosedQuotations(oRecordSet.Fields.Item(1).Value, GetSoucheDevisModele("U_Souche"), True).ToString
                                'MAJ du devis initial
                                oRecordSet_Bis.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_NUMDEVIS='" & DevisDuplicInit & "' where Code='" & CodeContrat.ToString & "'")
                                colListeAncienCTR.Add(frmDevis.OpenDevisUpdate(DevisDuplicInit, "Contrat Initial (" & oRecordSet.Fields.Item(0).Value.ToString & ")"))
                            Else
                                colListeAncienCTR.Add(frmDevis.OpenDevisUpdate(oRecordSet.Fields.Item(1).Value.ToString, "Nouveau Contrat (" & oRecordSet.Fields.Item(0).Value.ToString & ")"))
                            End If
                        End If
                    Next
                Else
                    ' Without copied contracts, the updated quote is opened only when the market
                    ' changed. LeContractID is the last contract ID assigned by the loops above.
                    If UpdateDevis <> "" And MAJMarcheDevis Then
                        SBOapp.MessageBox("Le transfert de la fiche équipement a été effectué sur un marché différent. Veuillez vérifier les prix du nouveau devis modèle.")
                        colListeAncienCTR.Add(frmDevis.OpenDevisUpdate(UpdateDevis, "contrat n°" & LeContractID.ToString))
                    End If
                End If
            ElseIf UpdateDevis <> "" And MAJMarcheDevis Then
                SBOapp.MessageBox("Le transfert de la fiche équipement a été effectué sur un marché différent. Veuillez vérifier les prix du nouveau devis modèle.")
                colListeAncienCTR.Add(frmDevis.OpenDevisUpdate(UpdateDevis, "contrat n°" & LeContractID.ToString))
            Else
                SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Devis " & RefDevis & " conservé", LogLevel.Trace)
            End If

            ' The selection form's parameters are reset before the amendment prompt sets them
            ' again.
            frmSelectionModeleContrat.ResetParam()

            If SBOforms.Item(pFormUID).TypeEx <> "IXVINOR_FAssTRFW" Then
                'Edition des documents d'avenant de transfert
                SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Proposition d'édition de document", LogLevel.Debug)
                'Edition de l'avenant
                If SBOapp.MessageBox("Voulez-vous générer le(s) document(s) ""Avenant de transfert de fiche d'équipement""?", 1, "Oui", "Non") = 1 Then
                    SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Edition de l'avenant", LogLevel.Trace)
                    ' The amendment model selection receives the quote forms opened above, the new
                    ' customer, the operation number and the document prefix.
                    frmSelectionModeleContrat.ListeOfFrmDevisToUpdate = colListeAncienCTR
                    frmSelectionModeleContrat.CardCode = CType(SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode"), SAPbouiCOM.UserDataSource).ValueEx
                    frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                    frmSelectionModeleContrat.Operation = oFE.NumOperation
                    frmSelectionModeleContrat.PrefixDoc = "Av_TransfertFE"
                    frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                    frmSelectionModeleContrat.insID = Nothing
                    ' ReDim gives insID two elements, indices 0 and 1. Only index 0 is set, to the
                    ' card read from the grid.
                    ReDim frmSelectionModeleContrat.insID(1)
                    frmSelectionModeleContrat.insID(0) = oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))
                    frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                Else
                    SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Pas d'edition de l'avenant", LogLevel.Debug)
                End If
            End If

            SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Fermeture de la fenêtre", LogLevel.Debug)
            ' The wizard form closes before the completion messages are shown.
            oForm.Close()
            SBOTools.SetStatusBarMessage("LocaOne : Transfert terminé.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            SBOapp.MessageBox("Transfert terminé.")
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_ValidationFE : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            ' The rollback is skipped when no transaction is open: before StartTransaction, after
            ' the commit, or after a failure path already ended it.
            If SBOTools.InTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogLevel.Info)
        End Try
    End Sub
#End Region

End Module
