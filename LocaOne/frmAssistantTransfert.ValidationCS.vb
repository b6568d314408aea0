' Validates a contract-and-equipment transfer started from an assistant form, moving service
' contracts and their equipment cards (OINS) to the customer in the form's CardCode data source
' through the SAP Business One DI and UI APIs. The procedure first rejects contracts that have
' service calls, then opens a transaction and gathers the selected contract, the equipment on it
' and every contract sharing that equipment. It splits the contract when only some equipment rows
' are selected, unlinks the related contracts, creates new warranty contracts for equipment left
' behind, updates the equipment cards and reassigns each contract to the new customer before
' relinking them. Depending on the form type it then either moves the model quotation to the
' target customer or shifts the warranty contract dates. Each step records what it touches in
' oAnnulation, which is saved before the commit. Any failure shows a status message, rolls the
' transaction back and leaves the procedure.
Option Explicit On

Imports ObsaTix
Imports ObsaTix.Objets
Imports LorriNo
Imports LorriNo.SBOTools


Partial Module frmAssistantTransfert

#Region "CS"

    ''' <summary>
    ''' Needs an open form whose UID is pFormUID, with grids gSelection and gSelFe, a row selected
    ''' in gSelection, and user data sources CardCode and DateTRF. Its form type must be one of the
    ''' three handled by the Select Case below. Any other type leaves oAnnulation as Nothing, so the
    ''' ContractID assignment raises and the Catch block reports it before any transaction is open.
    ''' </summary>
    Public Sub frmAssistantTransfert_DoValidationCS(pFormUID As String)
        ' Declared without a type so that it can hold whichever annulation class the form type
        ' selects. Type-specific members such as SaveInfoCS are reached later through CType, using
        ' the same form-type mapping.
        Dim oAnnulation
        Dim cardCode As String
        ' Holds every contract that shares equipment with the processed contract, keyed by its
        ' ContractID. A Collection raises on a duplicate key, so each Add is guarded by Contains.
        Dim collContrats As New Collection
        Dim collContratsGaranties As New Collection
        ' Holds the equipment InsIDs of the processed contract, each keyed by its own value. The
        ' same set later drives the equipment card updates and the amendment's insID array.
        Dim collFE As New Collection
        Dim collAddGarantie As Collection
        ' Maps a related contract number to a Collection of the InsIDs it covers that are not in
        ' collFE. Each key becomes one new warranty contract, and the same entries later select
        ' which contracts are relinked by hand.
        Dim htContratsToAdd As New Hashtable
        Dim collFrmDevisToUpdate As New Collection
        Dim ctrID, ctrNumGar, insId, OldQuotationDocEntry As String
        Dim newContratID As String
        ' Stays empty on the FAssTRFW path and when the contract has no row in the contract user
        ' table, so the quotation handling after the commit only logs.
        Dim newQuotationDocNum As String = ""

        ' This mapping from form type to annulation class must match the CType Select Case in the
        ' transfer-information loop, or those casts fail.
        Select Case SBOforms.Item(pFormUID).TypeEx
            Case "IXVINOR_FAssTRFW"
                oAnnulation = New clsAnnulTransfertCG_CS
            Case "IXVINOR_FAssTRF"
                oAnnulation = New clsAnnulTransfertLD_CS
            Case "IXVINOR_FAssTRFE"
                oAnnulation = New clsAnnulTransfertCE_CS
        End Select

        Dim rs1, rs2 As SAPbobsCOM.Recordset
        Dim newNumDoc As String

        Dim oSCTR As SAPbobsCOM.ServiceContracts
        Dim oSCTR_Garantie As SAPbobsCOM.ServiceContracts

        Dim currentContratID As String
        Dim idx As Integer
        Dim sUpdGarantieDate As String

        Dim oForm As SAPbouiCOM.Form
        Dim oItems As SAPbouiCOM.Items
        Dim g1, g As SAPbouiCOM.Grid
        ' Holds the original model quotation number. It stays empty wherever the quotation branch
        ' does not run.
        Dim devis As String = ""

        Try
            ' rs1 and rs2 are reused for every query below. rs2 is kept for queries issued while
            ' rs1 is still being iterated, so an outer loop's cursor is not lost.
            rs1 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oSCTR = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            ' oSCTR_Garantie is replaced by fresh objects later, so data loaded by one GetByKey or
            ' filled for one Add does not leak into the next use.
            oSCTR_Garantie = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

            oForm = SBOforms.Item(pFormUID)
            oItems = oForm.Items
            g1 = oItems.Item("gSelection").Specific
            g = oItems.Item("gSelFe").Specific

            ' GetDataTableRowIndex maps the first selected grid row, taken in row order, to its
            ' DataTable row. Column 0 of that row is the contract ID, so the mapping still holds
            ' when the grid's display order differs from the DataTable.
            currentContratID = g1.DataTable.GetValue(0, g1.GetDataTableRowIndex(g1.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))


            oAnnulation.ContractID = currentContratID

            ' This check runs before StartTransaction, so its early exit needs no rollback.
            If checkServicesCallsOnCS(currentContratID.ToString) Then
                SBOapp.MessageBox("Validation impossible, un appel de service existe sur ce contrat", 1, "Ok")
                Exit Sub
            Else
                ' From here on, every failure branch ends the transaction with a rollback before
                ' Exit Sub. The only commit comes after oAnnulation.Save and UpdateActivity.
                StartTransaction()

                'Selection du client et de son nom --------------------
                rs1.DoQuery("Select CstMrCode from OCTR where contractID=" & currentContratID.ToString)
                ' The client is set only when the contract exists in OCTR. Otherwise oAnnulation
                ' keeps whatever client it already had.
                If Not rs1.EoF Then
                    oAnnulation.client = rs1.Fields.Item(0).Value.ToString
                End If

                oAnnulation.AddElements(currentContratID, clsAnnulation.enTypeElement.ContratDeService)

                'Ajout des liens AnnulElmnt ------------------------------------

                'Recuperation des FE du contrat --------------------
                rs1.DoQuery("select ContractID, InsID from CTR1 where INSID in(select Insid from CTR1 where ContractID=" & currentContratID.ToString & ")")

                ' The query returns one row for each (contract, equipment) pair whose equipment
                ' also appears on the current contract. Contracts and equipment are therefore
                ' registered once per shared equipment, all before any split. Example: the current
                ' contract has E1 and E2, and contract W also covers E1; the rows are
                ' (current,E1), (current,E2) and (W,E1).
                While Not rs1.EoF
                    oAnnulation.AddElements(rs1.Fields.Item(0).Value.ToString, clsAnnulation.enTypeElement.ContratDeService)
                    oAnnulation.AddElements(rs1.Fields.Item(1).Value.ToString, clsAnnulation.enTypeElement.FicheEquipement)
                    rs1.MoveNext()
                End While


                ' Fewer selected gSelFe rows than total rows means a partial transfer. Example: 3
                ' equipment rows with 2 selected calls frmAssistantTransfert_ScindeContrat, whose
                ' returned ID becomes the contract processed from here on. With all 3 selected,
                ' the current contract itself is transferred and NewContractID is never set.
                If g.Rows.Count() <> g.Rows.SelectedRows.Count() Then
                    newContratID = frmAssistantTransfert_ScindeContrat(pFormUID)
                    oAnnulation.NewContractID = newContratID
                Else '--------------------------------------------------
                    newContratID = currentContratID
                End If

                ' An empty ID means the split returned no contract. The DI error text is shown,
                ' then the transaction is rolled back and logged.
                If newContratID = "" Then
                    SBOtools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_DoValidationCS : Une erreur s'est produite lors de la génération du nouveau contrat : " & SBOcomp.GetLastErrorDescription(), 5, True)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    AddLog("frmAssistantTransfert_DoValidationCS : Rollback effectué", LogLevel.Erreur)
                    Exit Sub
                End If


                'Ajout des liens AnnulElmnt ------------------------------------

                oAnnulation.AddElements(newContratID, clsAnnulation.enTypeElement.ContratDeService)

                'Récupération du nouveau contrat pour traitement
                If currentContratID <> newContratID Then
                    AddLog("frmAssistantTransfert_DoValidationCS : Transfert partiel du contrat " & currentContratID.ToString & ". Nouveau Contrat : " & newContratID.ToString, LogLevel.Info)
                    AddLog("frmAssistantTransfert_DoValidationCS : Mise à jour des dates du nouveau contrat " & newContratID.ToString, LogLevel.Info)

                    ' Or does not short-circuit, so both contracts are always loaded:
                    ' oSCTR_Garantie gets the new contract and oSCTR gets the original one.
                    If Not oSCTR_Garantie.GetByKey(newContratID) Or Not oSCTR.GetByKey(currentContratID) Then
                        SBOtools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_DoValidationCS : Impossible de retrouver le contrat que l'on vient de créer: " & SBOcomp.GetLastErrorDescription(), 5, True)
                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Exit Sub
                    End If

                    ' Only a regular-type original passes its end date to the new contract. For
                    ' other service types, the new contract keeps the end date it got from the
                    ' split.
                    If oSCTR.ServiceType = SAPbobsCOM.BoServiceTypes.srvcRegular Then
                        oSCTR_Garantie.EndDate = oSCTR.EndDate
                    End If

                    'On met à jour les dates des lignes
                    For idx = 0 To oSCTR_Garantie.Lines.Count - 1
                        ' Each line is set to the header's start and end, so all lines of the new
                        ' contract share the header period after the change above.
                        oSCTR_Garantie.Lines.SetCurrentLine(idx)
                        oSCTR_Garantie.Lines.StartDate = oSCTR_Garantie.StartDate
                        oSCTR_Garantie.Lines.EndDate = oSCTR_Garantie.EndDate
                    Next

                    If oSCTR_Garantie.Update() <> 0 Then
                        SBOtools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_DoValidationCS : Impossible de modifier les dates du nouveau contrat : " & SBOcomp.GetLastErrorDescription(), 5, True)
                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Exit Sub
                    Else
                        AddLog("LocaOne : frmAssistantTransfert_DoValidationCS : Mise à jour des dates du nouveau contrat effectuée", LogLevel.Info)

                        ' Read before any customer change, so cardCode still holds the original
                        ' customer. It fills the fourth label of the event row below.
                        cardCode = oSCTR.CustomerCode 'recuperation du cardCode pour la creation de l'avenant

                        'LOCAONE 4.7M creation d'un événement ----------------------------------------------
                        AddLog("frmAssistantTransfert_DoValidationCS : Création d'un événement dans IXVINOR_LOCAONE_EVTCS", LogLevel.Info)
                        ' Code and name are computed in the same INSERT as max(code)+1 over the
                        ' event table. Because the SELECT is a bare aggregate it always returns
                        ' one row, and coalesce yields '0' on an empty table. Example: existing
                        ' codes 0 to 4 give "5". The cast to integer requires every existing code
                        ' to be numeric.
                        Dim strSQLEvt As String = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " & _
                                                   "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & currentContratID.ToString & ", "
                        ' Values follow the column list: target CardCode, current date as
                        ' yyyyMMdd, time as HHmm (14:07 gives "1407"), nature 2, transfer date
                        ' from DateTRF, two empty labels, original customer, target customer, SBO
                        ' user name and machine name.
                        strSQLEvt = strSQLEvt & "'" & Objets.StrClean(oForm.DataSources.UserDataSources.Item("CardCode").Value.ToString.Trim) & "', "
                        strSQLEvt = strSQLEvt & "'" & Format(Date.Now, "yyyyMMdd") & "',"
                        strSQLEvt = strSQLEvt & "'" & Format(Date.Now, "HHmm") & "',"
                        strSQLEvt = strSQLEvt & "2,"
                        strSQLEvt = strSQLEvt & "'" & Format(CDate(oForm.DataSources.UserDataSources.Item("DateTRF").Value), "yyyyMMdd") & "',"
                        strSQLEvt = strSQLEvt & "'',"
                        strSQLEvt = strSQLEvt & "'',"
                        strSQLEvt = strSQLEvt & "'" & Objets.StrClean(cardCode) & "',"
                        strSQLEvt = strSQLEvt & "'" & Objets.StrClean(oForm.DataSources.UserDataSources.Item("CardCode").Value.ToString.Trim) & "',"
                        strSQLEvt = strSQLEvt & "'" & Objets.StrClean(SBOcomp.UserName) & "',"
                        strSQLEvt = strSQLEvt & "'" & Objets.StrClean(My.Computer.Name) & "'"
                        strSQLEvt = strSQLEvt & " FROM [@IXVINOR_LOCAONE_EVTCS]"

                        AddLog("frmAssistantTransfert_DoValidationCS : " & strSQLEvt, LogLevel.Debug)
                        ' oAnnulation.AddLastEvtCS is called right after each of these inserts, so
                        ' it follows the event row just written.
                        rs1.DoQuery(strSQLEvt)
                        'LOCAONE 4.7M creation d'un événement ----------------------------------------------

                        oAnnulation.AddLastEvtCS()
                    End If
                End If

                '----------------------------------------------------------------------
                ' Chargement des équipements et des contrats du nouveau contrat
                '----------------------------------------------------------------------


                'Recuperation des contrats garantie --------------------
                rs1.DoQuery("SELECT DISTINCT InsID FROM CTR1 WHERE ContractID=" & newContratID.ToString)
                ' Goes over each distinct equipment of the processed contract. For each one, every
                ' contract that lists that equipment is collected. This includes the processed
                ' contract itself, so collContrats is never empty when the contract has lines.
                While Not rs1.EoF
                    ' The query is DISTINCT for one contract, so the InsID key cannot repeat and
                    ' Add does not raise.
                    collFE.Add(rs1.Fields.Item("InsID").Value, rs1.Fields.Item("InsID").Value)

                    'LOCAONE 4.7M Creation d'un lien d'annulation de la FE ------------------------------------
                    oAnnulation.AddElements(rs1.Fields.Item("InsID").Value.ToString, clsAnnulation.enTypeElement.FicheEquipement)
                    'LOCAONE 4.7M Creation d'un lien d'annulation de la FE ------------------------------------

                    rs2.DoQuery("SELECT DISTINCT ContractID FROM CTR1 WHERE InsID=" & rs1.Fields.Item("InsID").Value.ToString)
                    While Not rs2.EoF
                        'LOCAONE 4.7M Creation d'un lien d'annulation du CS ------------------------------------
                        oAnnulation.AddElements(rs2.Fields.Item("ContractID").Value, clsAnnulation.enTypeElement.ContratDeService)
                        'LOCAONE 4.7M Creation d'un lien d'annulation du CS ------------------------------------

                        If Not collContrats.Contains(rs2.Fields.Item("ContractID").Value) Then
                            collContrats.Add(rs2.Fields.Item("ContractID").Value, rs2.Fields.Item("ContractID").Value)
                        End If
                        rs2.MoveNext()
                    End While
                    rs1.MoveNext()
                End While

                'Recuperation des FE liées a ces contrats
                For Each oSCTRNum As String In collContrats
                    ' Second pass: for each collected contract, any equipment not in collFE is
                    ' grouped under that contract. Example: the processed contract has E1, and
                    ' contract W covers E1 and E2; htContratsToAdd(W) becomes {E2}.
                    rs1.DoQuery("SELECT DISTINCT InsID FROM CTR1 WHERE ContractID=" & oSCTRNum.ToString)
                    While Not rs1.EoF
                        If Not collFE.Contains(rs1.Fields.Item(0).Value) Then

                            'LOCAONE 4.7M Creation d'un lien d'annulation de la FE ------------------------------------
                            oAnnulation.AddElements(rs1.Fields.Item(0).Value.ToString, clsAnnulation.enTypeElement.FicheEquipement)
                            'LOCAONE 4.7M Creation d'un lien d'annulation de la FE ------------------------------------


                            collAddGarantie = New Collection
                            ' Hashtable.Add raises on an existing key, so the existing collection
                            ' is taken out, extended and put back under the same key.
                            If htContratsToAdd.Contains(oSCTRNum) Then
                                collAddGarantie = htContratsToAdd.Item(oSCTRNum)
                                htContratsToAdd.Remove(oSCTRNum)
                            End If
                            ' InsIDs come from a DISTINCT query per contract, so the key is unique
                            ' within one contract's collection.
                            collAddGarantie.Add(rs1.Fields.Item(0).Value, rs1.Fields.Item(0).Value)
                            htContratsToAdd.Add(oSCTRNum, collAddGarantie)

                        End If

                        rs1.MoveNext()
                    End While
                Next oSCTRNum

                '----------------------------------------------------------------------
                ' Délinkage des contrats
                '----------------------------------------------------------------------
                For Each oSCTRNum As String In collContrats
                    ' Every collected contract is unlinked before new warranty contracts are
                    ' created and equipment cards are changed. The first failure rolls back
                    ' everything done so far.
                    If SBOtools.UnLinkServiceContract(oSCTRNum) Then
                        collContratsGaranties.Add(oSCTRNum)
                    Else
                        SBOtools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_ValidationCS : Erreur lors du délinkage du contrat " & currentContratID.ToString & " : " & SBOtools.LastErrorString, 5, True)
                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Exit Sub
                    End If
                Next oSCTRNum

                '----------------------------------------------------------------------
                ' Création des nouveaux contrats de garantie
                '----------------------------------------------------------------------

                oAnnulation.ContratsGarantiesScindés = New Hashtable
                ' One new contract is built per entry of htContratsToAdd. Its header is copied
                ' from the source contract by CopyInfosOfCS, and its lines are the equipment left
                ' outside collFE. ContratsGarantiesScindés maps each new contract key back to its
                ' source contract number.
                For Each oSCTRGarantieNum As String In htContratsToAdd.Keys
                    If oSCTR.GetByKey(oSCTRGarantieNum) Then
                        ' A fresh object for each source contract, so lines filled for one new
                        ' contract are not carried into the next Add.
                        oSCTR_Garantie = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

                        'on recopie les infos du contrat
                        CopyInfosOfCS(oSCTR, oSCTR_Garantie)
                        'pour ne pas faire d'erreur éventuelle:
                        cardCode = oSCTR.CustomerCode
                        oSCTR_Garantie.CustomerCode = cardCode
                        ' Forced to a serial-number contract because every line below is
                        ' identified by an equipment's internal serial number.
                        oSCTR_Garantie.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber

                        'on ajoute les lignes
                        For Each colInsid As String In htContratsToAdd(oSCTRGarantieNum)
                            ' Each InsID is read from OINS to copy serial numbers, item code, name
                            ' and group. An InsID with no OINS row is skipped without error.
                            rs1.DoQuery("select * from OINS where insId=" & colInsid.ToString)
                            If Not rs1.EoF Then
                                oSCTR_Garantie.Lines.InternalSerialNum = rs1.Fields.Item("InternalSN").Value
                                oSCTR_Garantie.Lines.ItemCode = rs1.Fields.Item("ItemCode").Value
                                oSCTR_Garantie.Lines.ItemName = rs1.Fields.Item("ItemName").Value
                                oSCTR_Garantie.Lines.ItemGroup = rs1.Fields.Item("ItemGroup").Value
                                oSCTR_Garantie.Lines.ManufacturerSerialNum = rs1.Fields.Item("manufSN").Value
                                If oSCTR_Garantie.Lines.Count < htContratsToAdd(oSCTRGarantieNum).count Then
                                    oSCTR_Garantie.Lines.Add()
                                End If
                            End If
                        Next colInsid



                        ' GetNewObjectKey is read twice right after a successful Add, and both
                        ' reads return the key of the contract just created.
                        If oSCTR_Garantie.Add <> 0 Then
                            SBOtools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_ValidationCS : Erreur lors de la création du nouveau contrat de garantie : " & SBOcomp.GetLastErrorDescription(), 5, True)
                            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            Exit Sub
                        Else
                            'LOCAONE 4.7M - ajouté un appel à la méthode add de la classe appelante
                            oAnnulation.ContratsGarantiesScindés.add(SBOcomp.GetNewObjectKey, oSCTRGarantieNum)
                            oAnnulation.AddElements(SBOcomp.GetNewObjectKey, clsAnnulation.enTypeElement.ContratDeService)


                            'LOCAONE 4.7M creation d'un événement ----------------------------------------------
                            AddLog("frmAssistantTransfert_DoValidationCS : Création d'un événement dans IXVINOR_LOCAONE_EVTCS", LogLevel.Info)
                            ' Same event layout as the one for the split contract, except
                            ' U_ContractID is the source contract. cardCode here is that source
                            ' contract's customer.
                            Dim strSQLEvt As String = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " & _
                                                       "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & oSCTRGarantieNum & ", "
                            strSQLEvt = strSQLEvt & "'" & Objets.StrClean(oForm.DataSources.UserDataSources.Item("CardCode").Value.ToString.Trim) & "', "
                            strSQLEvt = strSQLEvt & "'" & Format(Date.Now, "yyyyMMdd") & "',"
                            strSQLEvt = strSQLEvt & "'" & Format(Date.Now, "HHmm") & "',"
                            strSQLEvt = strSQLEvt & "2,"
                            strSQLEvt = strSQLEvt & "'" & Format(CDate(oForm.DataSources.UserDataSources.Item("DateTRF").Value), "yyyyMMdd") & "',"
                            strSQLEvt = strSQLEvt & "'',"
                            strSQLEvt = strSQLEvt & "'',"
                            strSQLEvt = strSQLEvt & "'" & Objets.StrClean(cardCode) & "',"
                            strSQLEvt = strSQLEvt & "'" & Objets.StrClean(oForm.DataSources.UserDataSources.Item("CardCode").Value.ToString.Trim) & "',"
                            strSQLEvt = strSQLEvt & "'" & Objets.StrClean(SBOcomp.UserName) & "',"
                            strSQLEvt = strSQLEvt & "'" & Objets.StrClean(My.Computer.Name) & "'"
                            strSQLEvt = strSQLEvt & " FROM [@IXVINOR_LOCAONE_EVTCS]"

                            rs1.DoQuery(strSQLEvt)
                            AddLog("frmAssistantTransfert_DoValidationCS : " & strSQLEvt, LogLevel.Debug)
                            'LOCAONE 4.7M creation d'un événement ----------------------------------------------

                            oAnnulation.AddLastEvtCS()

                        End If
                    Else
                        SBOtools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_DoValidationCS : Erreur lors de la modification du contrat : contrat " & oSCTRGarantieNum & " inaccessible.", 5, True)
                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Exit Sub
                    End If
                Next oSCTRGarantieNum

                '----------------------------------------------------------------------
                ' Mise à jour des fiches equipement avec le nouveau contrat de garantie
                '----------------------------------------------------------------------

                For Each colInsid As String In collFE
                    ' Runs after the unlinking and the new warranty contracts. Each equipment of
                    ' collFE is passed to frmAssistantTransfert_majFE with the processed
                    ' contract's ID and oAnnulation, and the first failure rolls everything back.
                    If Not frmAssistantTransfert_majFE(pFormUID, colInsid, newContratID, oAnnulation) Then
                        SBOtools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_ValidationCS : Erreur lors de la mise à jour de la FE " & colInsid.ToString & " : " & SBOcomp.GetLastErrorDescription(), 5, True)
                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Exit Sub
                    End If
                Next colInsid


                '----------------------------------------------------------------------
                ' Ajout des informations de transfert
                '----------------------------------------------------------------------
                For Each oSCTRNum As String In collContrats
                    ' For every collected contract: the old state is saved to oAnnulation, the
                    ' customer and remarks are replaced, the contract is updated, a history entry
                    ' is written and an event row is inserted.
                    If oSCTR.GetByKey(oSCTRNum) Then

                        ' Read before CustomerCode is reassigned, so the event below records the
                        ' previous customer in its fourth label.
                        cardCode = oSCTR.CustomerCode 'recuperation du cardCode pour la creation de l'avenant

                        'LOCAONE 4.6 2.5 Modif le 30/03/09 ----------------------------------------------
                        Select Case oForm.TypeEx
                            Case "IXVINOR_FAssTRF"
                                CType(oAnnulation, clsAnnulTransfertLD_CS).SaveInfoCS(oSCTR)
                            Case "IXVINOR_FAssTRFW"
                                CType(oAnnulation, clsAnnulTransfertCG_CS).SaveInfoCS(oSCTR)
                            Case "IXVINOR_FAssTRFE"
                                CType(oAnnulation, clsAnnulTransfertCE_CS).SaveInfoCS(oSCTR)
                        End Select
                        'LOCAONE 4.6 2.5 Modif le 30/03/09 ----------------------------------------------
                        oSCTR.CustomerCode = oForm.DataSources.UserDataSources.Item("CardCode").Value.ToString.Trim
                        ' Remarks is replaced by the text of the Nom edit field, not appended to.
                        oSCTR.Remarks = CType(oItems.Item("Nom").Specific, SAPbouiCOM.EditText).Value.ToString
                        'MAJ
                        Dim lErr As Integer
                        lErr = oSCTR.Update()

                        If lErr <> 0 Then
                            SBOtools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_ValidationCS : Erreur lors de la mise à jour du contrat " & currentContratID.ToString & " : " & SBOcomp.GetLastErrorDescription(), 5, True)
                            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            AddLog("frmAssistantTransfert_ValidationCS : Rollback effectué", LogLevel.Erreur)
                            Exit Sub
                        End If

                        ' Ajout d'un historique - 31/08/09
                        AddHistoCtr(oSCTRNum)


                        'LOCAONE 4.7M creation d'un événement ----------------------------------------------
                        AddLog("frmAssistantTransfert_DoValidationCS : Création d'un événement dans IXVINOR_LOCAONE_EVTCS", LogLevel.Info)
                        ' Same event layout. U_ContractID is this contract, and cardCode holds its
                        ' customer from before the update.
                        Dim strSQLEvt As String = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " & _
                                                   "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & oSCTRNum.ToString & ", "
                        strSQLEvt = strSQLEvt & "'" & Objets.StrClean(oForm.DataSources.UserDataSources.Item("CardCode").Value.ToString.Trim) & "', "
                        strSQLEvt = strSQLEvt & "'" & Format(Date.Now, "yyyyMMdd") & "',"
                        strSQLEvt = strSQLEvt & "'" & Format(Date.Now, "HHmm") & "',"
                        strSQLEvt = strSQLEvt & "2,"
                        strSQLEvt = strSQLEvt & "'" & Format(CDate(oForm.DataSources.UserDataSources.Item("DateTRF").Value), "yyyyMMdd") & "',"
                        strSQLEvt = strSQLEvt & "'',"
                        strSQLEvt = strSQLEvt & "'',"
                        strSQLEvt = strSQLEvt & "'" & Objets.StrClean(cardCode) & "',"
                        strSQLEvt = strSQLEvt & "'" & Objets.StrClean(oForm.DataSources.UserDataSources.Item("CardCode").Value.ToString.Trim) & "',"
                        strSQLEvt = strSQLEvt & "'" & Objets.StrClean(SBOcomp.UserName) & "',"
                        strSQLEvt = strSQLEvt & "'" & Objets.StrClean(My.Computer.Name) & "'"
                        strSQLEvt = strSQLEvt & " FROM [@IXVINOR_LOCAONE_EVTCS]"

                        AddLog("frmAssistantTransfert_DoValidationCS : " & strSQLEvt, LogLevel.Debug)
                        rs1.DoQuery(strSQLEvt)

                        'LOCAONE 4.7M creation d'un événement ----------------------------------------------
                        oAnnulation.AddLastEvtCS()

                    Else
                        SBOtools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_DoValidationCS : Erreur lors de la modification du contrat : contrat " & currentContratID.ToString & " inaccessible.", 5, True)
                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Exit Sub
                    End If
                Next oSCTRNum

                For Each oSCTRNum As String In collContrats

                    ' Copies the alert text and alert date fields from the form into this
                    ' contract's row of the contract user table, after passing both through
                    ' StrClean.
                    rs1.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_AlerteTxt='" & StrClean(GetValEditText(pFormUID, "tAlerteTex")) & "' , U_AlerteDate='" & StrClean(GetValEditText(pFormUID, "tAlerteDat")) & "' where Code='" & oSCTRNum.ToString & "'")

                    ' A contract that had equipment split off is relinked by hand from its backup,
                    ' leaving out the equipment now on new warranty contracts. All other contracts
                    ' go through SBOtools.ReLinkServiceContract.
                    If htContratsToAdd.ContainsKey(oSCTRNum.ToString) Then ' si on avait scinde le contrat, dans ce cas : il n'y a qu'une garantie dans colAddGarantie 
                        If oSCTR.GetByKey(oSCTRNum) Then
                            ' colBackupLinkServiceContract is read by contract number here. Its
                            ' entry is removed only once the update below succeeds.
                            Dim backupLink As SBOTools.structBackupLinkServiceContract = colBackupLinkServiceContract(oSCTRNum.ToString)            'récupere la copie juste avant 
                            ' Restores the contract type held in the backup.
                            oSCTR.ContractType = backupLink.ContractType

                            For Each currContractLine As SBOTools.structBackupLinkServiceContract_Line In backupLink.ContractLines

                                ' Backup lines hold ItemCode and InternalSerialNum only, so the
                                ' InsID is looked up in OINS to compare with the split-off set. A
                                ' backup line with no matching equipment card is skipped.
                                rs1.DoQuery("select InsID from OINS where ItemCode='" & StrClean(currContractLine.ItemCode) & "' And InternalSN='" & StrClean(currContractLine.InternalSerialNum) & "'")

                                If Not rs1.EoF Then
                                    collAddGarantie = htContratsToAdd(oSCTRNum.ToString)
                                    If Not collAddGarantie.Contains(rs1.Fields.Item("InsId").Value) Then


                                        ' A line is appended only when the current line already
                                        ' has a serial number, so an empty current line is filled
                                        ' rather than left blank.
                                        If Not oSCTR.Lines.InternalSerialNum = "" Then
                                            oSCTR.Lines.Add()
                                        End If
                                        If currContractLine.InternalSerialNum <> "" Then
                                            oSCTR.Lines.InternalSerialNum = currContractLine.InternalSerialNum
                                            oSCTR.Lines.ItemCode = currContractLine.ItemCode
                                            oSCTR.Lines.StartDate = currContractLine.StartDate
                                            ' Each line date is capped at the header's: the
                                            ' earlier of the backup line date and the header date
                                            ' is kept. Example: a backup EndDate later than the
                                            ' header EndDate gets the header EndDate.
                                            If (currContractLine.TerminationDate <= oSCTR.TerminationDate) Then
                                                oSCTR.Lines.TerminationDate = currContractLine.TerminationDate
                                            Else
                                                oSCTR.Lines.TerminationDate = oSCTR.TerminationDate
                                            End If

                                            If (currContractLine.EndDate <= oSCTR.EndDate) Then
                                                oSCTR.Lines.EndDate = currContractLine.EndDate
                                            Else
                                                oSCTR.Lines.EndDate = oSCTR.EndDate
                                            End If
                                        End If

                                    End If
                                End If
                            Next currContractLine
                        Else
                            SBOtools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_DoValidationCS : Erreur lors du relinkage manuel du contrat " & oSCTRNum.ToString & " : contrat inaccessible.", 5, True)
                            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            Exit Sub
                        End If
                        ' The return value of Update is not read; success is judged by
                        ' GetLastErrorCode right after.
                        oSCTR.Update()
                        If SBOcomp.GetLastErrorCode() = 0 Then
                            colBackupLinkServiceContract.Remove(oSCTRNum)
                            AddLog("SBOTools:ReLinkManuelServiceContract(" & oSCTRNum.ToString & ") Ok", LogLevel.Detail)
                        Else
                            SBOtools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_ValidationCS : Erreur lors du relinkage manuel du contrat " & oSCTRNum.ToString & " : " & SBOcomp.GetLastErrorDescription(), 5, True)
                            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            Exit Sub
                        End If


                    Else
                        If Not SBOtools.ReLinkServiceContract(oSCTRNum) Then
                            SBOtools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_ValidationCS : Erreur lors du relinkage du contrat " & oSCTRNum.ToString & " : " & SBOtools.LastErrorString, 5, True)
                            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            Exit Sub
                        End If
                    End If
                    ' Ajout d'un historique - 31/08/09
                    AddHistoCtr(oSCTRNum)
                Next oSCTRNum


                'CASE MARCHE
                Dim deviscontratmarche As Boolean = False
                ' deviscontratCorrespondance maps a quotation DocNum to a label naming the old or
                ' the new contract. Each key is opened for update after the commit.
                ' deviscontratmarche records that the market was changed.
                Dim deviscontratCorrespondance As New Hashtable
                ' Form types other than IXVINOR_FAssTRFW move the model quotation to the target
                ' customer. IXVINOR_FAssTRFW shifts the warranty contract dates instead.
                If Not SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssTRFW" Then
                    ' Code is the contract ID, so at most one row is expected. With no row the
                    ' loop does nothing, and devis and newQuotationDocNum stay empty.
                    rs1.DoQuery("SELECT Code, U_NUMDEVIS FROM [@IXVINOR_CONTRATSERVICE] WHERE Code=" & currentContratID)

                    While Not rs1.EoF
                        'Mise à jour du devis associé , numéro du nouveau devis modèle 
                        devis = rs1.Fields.Item("U_NUMDEVIS").Value

                        ' Partial transfer: the old contract's quotation is duplicated in the
                        ' model-quotation series. Only when DuplicateClosedQuotations returns a
                        ' different number does the old contract point to the copy and that copy
                        ' get an entry in the correspondence table.
                        If (currentContratID <> newContratID) Then ' si on cree le contrat , on met à jour le devis modèle de l'ancien contrat pour le rendre vierge
                            newNumDoc = SBOtools.DuplicateClosedQuotations(Integer.Parse(devis), LocaOne.GetSoucheDevisModele("U_Souche"), True)
                            If newNumDoc = "" Then
                                SBOtools.SetStatusBarMessage("LocaOne : Erreur lors de la modification du devis associé : " & SBOtools.LastErrorSource & " : " & SBOtools.LastErrorString, 5, True)
                                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                                Exit Sub
                            End If

                            If Not newNumDoc = devis Then
                                deviscontratCorrespondance.Add(newNumDoc, "ancien contrat n°" & currentContratID)
                                rs2.DoQuery("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS=" & StrClean(newNumDoc) & " WHERE Code=" & currentContratID)
                            End If

                            ' The original quotation is passed to QuotationSuperUpdate with the
                            ' target CardCode and the values of cAgence, Nom and DepLiv. The
                            ' returned DocNum becomes the new contract's quotation.
                            newQuotationDocNum = SBOtools.QuotationSuperUpdate(devis, oForm.DataSources.UserDataSources.Item("CardCode").Value, True, True, SBOtools.GetValComboBox(pFormUID, "cAgence"), "U_IXVINOR_Chantier", SBOtools.GetValEditText(pFormUID, "Nom"), LocaOne.GetSoucheDevisModele("U_Souche"), True, True, "U_DEP_LIV", SBOtools.GetValEditText(pFormUID, "DepLiv"))
                            ' OrElse keeps UpdateQuotationLineChantierByDocNum from running when
                            ' no quotation number came back.
                            If newQuotationDocNum = "" OrElse Not LocaOne.UpdateQuotationLineChantierByDocNum(newQuotationDocNum) Then
                                SBOtools.SetStatusBarMessage("LocaOne : Erreur lors de la modification du devis associé : " & SBOtools.LastErrorSource & " : " & SBOtools.LastErrorString, 5, True)
                                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                                Exit Sub
                            End If
                            deviscontratCorrespondance.Add(newQuotationDocNum, "nouveau contrat n°" & newContratID)
                            rs2.DoQuery("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS=" & StrClean(newQuotationDocNum) & " WHERE Code=" & newContratID)

                            ' Shown before the commit, while the transaction is still open.
                            SBOapp.MessageBox("Le transfert du/des équipement(s) du contrat " & currentContratID & " a généré un nouveau contrat (" & newContratID & "). Les devis modèles doivent être modifiés manuellement.", 1, "Ok")
                        Else
                            ' Full transfer: the same quotation update runs, but there is no
                            ' duplicate because old and new contract are the same.
                            newQuotationDocNum = SBOtools.QuotationSuperUpdate(devis, oForm.DataSources.UserDataSources.Item("CardCode").Value, True, True, SBOtools.GetValComboBox(pFormUID, "cAgence"), "U_IXVINOR_Chantier", SBOtools.GetValEditText(pFormUID, "Nom"), LocaOne.GetSoucheDevisModele("U_Souche"), True, True, "U_DEP_LIV", SBOtools.GetValEditText(pFormUID, "DepLiv"))
                            If newQuotationDocNum = "" OrElse Not LocaOne.UpdateQuotationLineChantierByDocNum(newQuotationDocNum) Then
                                SBOtools.SetStatusBarMessage("LocaOne : Erreur lors de la modification du devis associé : " & SBOtools.LastErrorSource & " : " & SBOtools.LastErrorString, 5, True)
                                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                                Exit Sub
                            End If
                            rs2.DoQuery("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS=" & StrClean(newQuotationDocNum) & " WHERE Code=" & newContratID)

                        End If
                        'Recuperation du marche du devis
                        OldQuotationDocEntry = SBOtools.GetSelect("Select U_Marche from OQUT where DocNum = '" & StrClean(devis.ToString) & "'")

                        'Mise à jour du marche du devis initial
                        rs2.DoQuery("UPDATE OQUT SET U_MARCHE='" & StrClean(SBOtools.GetValComboBox(pFormUID, "cMarche")) & "' WHERE DocNum=" & StrClean(newQuotationDocNum))
                        ' Example: the original quotation's market is A and cMarche is B. The flag
                        ' is set and the new quotation is added to the correspondence table if it
                        ' is not already there, so it is opened for a price check after the
                        ' commit.
                        If SBOtools.GetValComboBox(pFormUID, "cMarche") <> OldQuotationDocEntry Then
                            deviscontratmarche = True
                            If Not deviscontratCorrespondance.ContainsKey(newQuotationDocNum) Then
                                deviscontratCorrespondance.Add(newQuotationDocNum, "nouveau contrat n°" & newContratID)
                            End If
                        End If

                        'Sauvegarde de l'ancien numéro de devis pour la close Document
                        oAnnulation.AncienDevis = devis

                        rs1.MoveNext()
                    End While


                Else ' Cas de la fiche equipement avec un seul contrat 
                    'recupere info sur contrat de garantie 
                    AddLog("Mise à jour du contrat de garantie : nouvelles dates", LogLevel.Erreur)
                    ' FAssTRFW path: the processed contract is moved to the start date in tDateDeb
                    ' and keeps its length in days. ancienneDate keeps the old start for the
                    ' annulation.
                    oSCTR_Garantie = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
                    If oSCTR_Garantie.GetByKey(newContratID) Then

                        'Modifie sa date du contrat
                        oAnnulation.ancienneDate = oSCTR_Garantie.StartDate
                        ' Example: a contract spanning 364 days gives nJour = 364, so the new
                        ' EndDate is the new StartDate plus 364 days.
                        Dim nJour As Integer = DateDiff(DateInterval.Day, oSCTR_Garantie.StartDate, oSCTR_Garantie.EndDate)

                        oSCTR_Garantie.StartDate = SBOtools.DStr2Date(oItems.Item("tDateDeb").Specific.Value)
                        oSCTR_Garantie.EndDate = DateAdd(DateInterval.Day, nJour, oSCTR_Garantie.StartDate)
                        ' For a terminated contract, the termination date is clamped into the new
                        ' period: if earlier than StartDate it becomes StartDate, and if later
                        ' than EndDate it becomes EndDate.
                        If oSCTR_Garantie.Status = SAPbobsCOM.BoSvcContractStatus.scs_Terminated Then
                            If oSCTR_Garantie.TerminationDate < oSCTR_Garantie.StartDate Then
                                oSCTR_Garantie.TerminationDate = oSCTR_Garantie.StartDate
                            End If
                            If oSCTR_Garantie.TerminationDate > oSCTR_Garantie.EndDate Then
                                oSCTR_Garantie.TerminationDate = oSCTR_Garantie.EndDate
                            End If
                        End If

                        ' Lines take the header's new start and end, and a line termination date
                        ' later than the header's is brought down to it.
                        For idx = 0 To oSCTR_Garantie.Lines.Count - 1
                            oSCTR_Garantie.Lines.SetCurrentLine(idx)
                            oSCTR_Garantie.Lines.StartDate = oSCTR_Garantie.StartDate
                            oSCTR_Garantie.Lines.EndDate = oSCTR_Garantie.EndDate
                            If oSCTR_Garantie.Lines.TerminationDate > oSCTR_Garantie.TerminationDate Then
                                oSCTR_Garantie.Lines.TerminationDate = oSCTR_Garantie.TerminationDate
                            End If
                            If oSCTR_Garantie.Lines.EndDate > oSCTR_Garantie.EndDate Then
                                oSCTR_Garantie.Lines.EndDate = oSCTR_Garantie.EndDate
                            End If
                        Next

                        If oSCTR_Garantie.Update <> 0 Then
                            SBOtools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_ValidationCS : Erreur lors de la modification du nouveau contrat de garantie : " & SBOcomp.GetLastErrorDescription(), 5, True)
                            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            Exit Sub
                        Else
                            AddLog("Mise à jour du contrat de garantie : effectuée", LogLevel.Info)
                        End If
                    Else
                        SBOtools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_ValidationCS : Erreur lors de la modification du nouveau contrat de garantie : Impossible d'accéder au contrat", 5, True)
                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Exit Sub
                    End If


                End If

                ' Save returns the operation number, kept in frmAssistantTransfert_NumOp and
                ' passed to UpdateActivity. Both run before the commit, inside the transaction.
                frmAssistantTransfert_NumOp = oAnnulation.Save()

                'Mise à jour de l'activité
                UpdateActivity(pFormUID, frmAssistantTransfert_NumOp)

                ' Commit. Everything after this point runs outside the transaction, so a later
                ' failure does not undo the transfer. UpdateDevisModeleContractID then receives
                ' newContratID converted with CInt.
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

                'Changement du libelle du dernier devis modèle utilisé dans le nouveau contrat.
                UpdateDevisModeleContractID(CInt(newContratID))


                'Transfert des devis : avec nouveau contrat - ancien contrat devient vierge
                'modification des lignes quotation
                'Cloture devis
                If Not (newQuotationDocNum = "") AndAlso newQuotationDocNum <> devis Then
                    ' Reached only when a new quotation number was produced and differs from the
                    ' original one.
                    AddLog("frmAssistantTransfert_ValidationCS : Devis " & devis & " devenu " & newQuotationDocNum, LogLevel.Info)

                    'Message après finvalidation
                    If deviscontratmarche Then
                        SBOapp.MessageBox("Le transfert de la fiche équipement a été effectué sur un marché différent. Veuillez vérifier les prix du nouveau devis modèle.", 1, "Ok")
                    End If
                    ' The original quotation is closed only if no contract row still references
                    ' it. Example: in a partial transfer where the duplicate kept the same number,
                    ' the old contract still points to devis, so it is kept.
                    rs2.DoQuery("Select 1 from [@IXVINOR_CONTRATSERVICE] where U_NumDevis='" & devis & "'")
                    If rs2.EoF Then ' si devis n'à pas de lien avec ancien contrat : on essaie de fermer le document
                        AddLog("frmAssistantTransfert_ValidationCS : Cloture du devis " & devis, LogLevel.Info)
                        frmDevis.CloseDevis(devis)
                    Else
                        AddLog("frmAssistantTransfert_ValidationCS : Devis " & devis & " conservé", LogLevel.Info)
                    End If

                    ' Each quotation in the correspondence table is opened for update. The
                    ' returned objects are collected for the amendment selection below.
                    For Each Key As String In deviscontratCorrespondance.Keys
                        collFrmDevisToUpdate.Add(frmDevis.OpenDevisUpdate(Key, deviscontratCorrespondance(Key).ToString))
                    Next

                Else
                    ' Reached when the quotation number did not change or none was produced. A
                    ' form is opened only when the market changed.
                    If Not newQuotationDocNum = "" And deviscontratmarche Then
                        SBOapp.MessageBox("Le transfert de la fiche équipement a été effectué sur un marché différent. Veuillez vérifier les prix du nouveau devis modèle.", 1, "Ok")
                        collFrmDevisToUpdate.Add(frmDevis.OpenDevisUpdate(newQuotationDocNum, ""))
                    Else
                        AddLog("frmAssistantTransfert_ValidationCS : Devis " & devis & " conservé", LogLevel.Info)
                    End If
                End If

                ' Parameters are reset before the amendment selection is set up below.
                frmSelectionModeleContrat.ResetParam()

                Dim rep As Integer

                ' Transfer amendments are not offered for IXVINOR_FAssTRFW forms.
                If Not SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssTRFW" Then

                    ' MessageBox returns 1 for the first button, "Oui".
                    rep = SBOapp.MessageBox("Voulez-vous générer le(s) document(s) ""Avenant de transfert de contrat""?", 1, "Oui", "Non")

                    If rep = 1 Then
                        frmSelectionModeleContrat.ListeOfFrmDevisToUpdate = collFrmDevisToUpdate
                        frmSelectionModeleContrat.CardCode = SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode").ValueEx
                        frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                        frmSelectionModeleContrat.PrefixDoc = "Av_TransfertContrat"
                        frmSelectionModeleContrat.Operation = oAnnulation.NumOperation
                        frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                        frmSelectionModeleContrat.insID = Nothing ' RAZ table de IntSN pour forcer le recalcul
                        ' ReDim takes an upper bound, so n equipment give n+1 slots. Example: 2
                        ' equipment fill indexes 0 and 1, and index 2 stays Nothing.
                        ReDim frmSelectionModeleContrat.insID(collFE.Count)
                        Dim idx2 As Integer = 0

                        For Each oFEInsId As String In collFE

                            frmSelectionModeleContrat.insID(idx2) = oFEInsId
                            idx2 += 1

                        Next
                        frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)

                    End If
                End If


                ' The assistant form closes after a successful transfer, whether or not an
                ' amendment was requested.
                oForm.Close()

                SBOtools.SetStatusBarMessage("LocaOne : Transfert terminé.", 5, False)
                SBOapp.MessageBox("Transfert terminé.", 1, "Ok")

            End If

        Catch ex As Exception
            ' Any exception is reported with its stack trace. A rollback is attempted only while a
            ' transaction is open, so exceptions before StartTransaction or after the commit roll
            ' nothing back.
            SBOtools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_ValidationCS : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 5, True)
            If SBOtools.InTransaction Then
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
        End Try

    End Sub

#End Region



End Module
