' Validates the renewal wizard for delivery-note based rentals and builds the renewed service
' contract inside one DI API transaction. It first checks that the selected delivery notes share
' one partner channel, then checks the input, updates the model quotation and updates equipment
' cards and warranties. It then creates the new contract with one line per equipment card, links
' the old contract to it, writes event rows, flags the delivery notes and adds the contract
' extension row. The delivery notes, quotation, cards, contract and events it touches are recorded
' on a clsAnnulRenouvellementLD_BL object, whose Save result becomes the operation number. After
' the commit it offers document printing, fixes the next contract key and closes the form.
Imports ObsaTix.Objets
Imports LorriNo

Partial Module frmAssistantRenouvellement

    ''' <summary>
    ''' pFormUID must name an open wizard form whose gSelection grid holds delivery notes with the
    ''' DocEntry in column 0. The module-level frmAssistantRenouvellement_Key, _CardCode,
    ''' _AncienSuiviRen and model quotation values are read here, but only the key is checked for
    ''' Nothing.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_ValidationBL(ByVal pFormUID As String)
        Dim DealForm As Boolean = False
        Dim oBL As SAPbobsCOM.Documents
        'Pour la gestion du canal partenaire / paiement partenaire (AVRIL 2014)
        Dim UnCanalPartenaire As String
        ' One contract object serves three steps: it is added, then reloaded with GetByKey to
        ' rewrite its dates, then reloaded again after the commit to feed the print form.
        Dim UpdContrat As SAPbobsCOM.ServiceContracts
        Dim oGridTodo As SAPbouiCOM.Grid
        Dim oGridDone As SAPbouiCOM.Grid
        Dim RetCode As Integer
        Dim DocEntryBL As String
        Dim NCFE As String
        Dim oServiceContract As SAPbobsCOM.ServiceContracts
        Dim oCustomerEquipmentCard As SAPbobsCOM.CustomerEquipmentCards
        Dim sSQLfin As String = ""
        Dim ErrCode As Integer
        Dim form As SAPbouiCOM.Form
        Dim oItems As SAPbouiCOM.Items
        Dim oCS As SAPbobsCOM.UserTable
        Dim ErrMsg As String = ""
        ' Receives the InsID of each equipment card put on the new contract. Its entries drive the
        ' EVTFE event inserts and are handed to the print form as its insID list.
        Dim fins As Integer() = {}
        Dim BLCardCode As String
        Dim ErrSaisie As String

        Dim oRes As SAPbobsCOM.Recordset
        Dim oRes2 As SAPbobsCOM.Recordset

        ' Shown once the key check has passed. Every exit after that point closes it before
        ' returning.
        Dim waiter As New IXVINOR_Waiter.clsWaiter()
        ' Collects the delivery notes, quotation, equipment cards, new contract and event rows
        ' touched by this run. Its Save call near the end, still inside the transaction, yields
        ' the operation number.
        Dim oAnnulDeal As New clsAnnulRenouvellementLD_BL

        Dim idx As Integer
        Dim NumContrat As Integer
        Dim NumBL As Integer

        Dim Duree As Integer
        Dim DureeSuppl As Integer
        Dim DureeFact As Integer
        Dim DureeInitiale As Integer

        form = SBOforms.Item(pFormUID)
        oItems = form.Items

        oGridTodo = oItems.Item("gSelection").Specific
        oGridDone = oItems.Item("gSelFE").Specific

        UnCanalPartenaire = ""

        ' Only the IXVINOR_FAssREND form type flags the operation as a deal renewal.
        Select Case form.TypeEx
            Case "IXVINOR_FAssREN"
                SBOTools.AddLog("Renouvellement_ValidationBL : Debut (Longue durée)", 3)
            Case "IXVINOR_FAssREND"
                SBOTools.AddLog("Renouvellement_ValidationBL : Debut (Longue durée)", 3)
                oAnnulDeal.IsDealRenew = True
        End Select

        ' Checked before the waiter opens and before any transaction starts, so this early exit
        ' has nothing to close and nothing to roll back.
        If frmAssistantRenouvellement_Key Is Nothing Then
            SBOTools.AddLog("Renouvellement_ValidationBL : frmAssistantRenouvellement_Key Is Nothing : validation annulée", 0)
            SBOapp.MessageBox("Une erreur est survenue, veuillez relancer l'assistant")
            Exit Sub
        End If

        waiter.Show("Traitement en cours..." + Chr(13) + Chr(10) + "Merci de bien vouloir patienter...", "CC")

        ' Only the rental selection "L" runs the channel check, and it is also the only path that
        ' fills oAnnulDeal.ColBLs. Nothing has been written to the database yet, so the exits in
        ' this block need no rollback.
        If CType(oItems.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value = "L" Then
            SBOTools.AddLog("Renouvellement_ValidationBL : Vérification du canal paratenaire", 4)

            'Vérification que les BL ont un canal parternaire en commun (AVRIL 2014)
            oBL = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDeliveryNotes)

            ' Selected rows are read in row order. The first delivery note sets the reference
            ' channel. A note with an empty channel, or with a channel different from the
            ' reference, stops the renewal. Example: channels C1, C1, C2 abort on the third note.
            For i As Integer = 0 To (oGridTodo.Rows.SelectedRows.Count - 1)
                DocEntryBL = oGridTodo.DataTable.GetValue(0, oGridTodo.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString()
                oAnnulDeal.ColBLs.Add(DocEntryBL)

                oBL.GetByKey(DocEntryBL)
                If oBL.BPChannelCode = "" Then
                    SBOTools.AddLog("Renouvellement_ValidationBL : Le BL n°" & oBL.DocNum.ToString() & _
                                            " n'a pas de canal partenaire renseigné", 4)
                    waiter.Close()
                    SBOapp.MessageBox("Echec du renouvellement : Le BL n°" & oBL.DocNum.ToString() & " n'a pas de canal partenaire renseigné")
                    Exit Sub
                Else
                    If UnCanalPartenaire = "" Then
                        UnCanalPartenaire = oBL.BPChannelCode
                    ElseIf UnCanalPartenaire <> oBL.BPChannelCode Then
                        SBOTools.AddLog("Renouvellement_ValidationBL : Les canaux partenaires des BL sélectionnés sont différents", 4)
                        waiter.Close()
                        SBOapp.MessageBox("Echec du renouvellement : Les canaux partenaires des BL sélectionnés sont différents")
                        Exit Sub
                    End If
                End If
            Next i
        End If

        SBOTools.AddLog("Renouvellement_ValidationBL : Vérification de la saisie", 4)
        ' CheckSaisie returns an empty string when the input is complete. Otherwise its text names
        ' the field, with an "(Err)" marker when a value is present but wrong. That marker selects
        ' between the two messages at the end of this method.
        ErrSaisie = frmAssistantRenouvellement_CheckSaisie(pFormUID)
        If ErrSaisie = String.Empty Then
            Try
                ' From here on, each failing step ends the transaction with a rollback, closes the
                ' waiter and exits. No contract, quotation, delivery-note or user-table change
                ' made in this run survives a partial failure.
                SBOTools.StartTransaction()

                oRes = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRes2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                'Création des objets DI
                oCustomerEquipmentCard = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
                oServiceContract = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

                ' With DealForm False, the model quotation is generated and updated, and
                ' BLCardCode takes the quotation's ship-to code. Otherwise BLCardCode is an empty
                ' string.
                If Not DealForm Then
                    '1. GENERATION DU DEVIS MODELE
                    If Not frmAssistantRenouvellement_GenereDevisModele(pFormUID) Then
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        waiter.Close()
                        Exit Sub
                    End If
                    SBOTools.AddLog("Renouvellement_ValidationBL (Longue durée) : Mise à jour du devis modèle (DocEntry=" & frmAssistantRenouvellement_DevisModele_DocEntry.ToString() & ")", 4)
                    ' Reads the quotation back by DocEntry to get its ship-to code. When no row
                    ' comes back, BLCardCode becomes Nothing and the quotation is left unchanged.
                    oRes.DoQuery("select OQUT.DocEntry as 'docEntry', OQUT.shipToCode as 'agence' from OQUT where DocEntry=" + frmAssistantRenouvellement_DevisModele_DocEntry.ToString())
                    If Not oRes.EoF Then
                        Dim oBLNC As SAPbobsCOM.Documents
                        oBLNC = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)

                        If oBLNC.GetByKey(oRes.Fields.Item("DocEntry").Value.ToString()) Then
                            oAnnulDeal.DevisModele = oRes.Fields.Item("DocEntry").Value.ToString()

                            'Recopier le chantier du CE
                            oAnnulDeal.Chantier = oBLNC.UserFields.Fields.Item("U_IXVINOR_Chantier").Value
                            ' The previous chantier value is stored on oAnnulDeal before being
                            ' replaced with the tNom text. Both document dates are then moved to
                            ' the current time before the update.
                            oBLNC.UserFields.Fields.Item("U_IXVINOR_Chantier").Value = CType(oItems.Item("tNom").Specific, SAPbouiCOM.EditText).Value.ToString()
                            oBLNC.DocDate = Now
                            oBLNC.DocDueDate = Now
                            If oBLNC.Update() = 0 Then
                                SBOTools.AddLog("Renouvellement_ValidationBL (Longue durée) : Mise à jour du devis modèle effectuée", 4)
                            Else
                                SBOTools.SetStatusBarMessage("LocaOne : " & "frmAssistantRenouvellement_ValidationBL : " & SBOcomp.GetLastErrorDescription(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                                waiter.Close()
                                Exit Sub
                            End If
                        Else
                            SBOTools.SetStatusBarMessage("LocaOne : " & "frmAssistantRenouvellement_ValidationBL : Impossible de modifier le devis modèles : Devis inaccessible", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            SBOTools.AddLog("frmAssistantRenouvellement_ValidationBL : RollBack effectué", 3)
                            waiter.Close()
                            Exit Sub
                        End If
                        ' An empty ship-to code is turned into Nothing, so ModifFEetGarantie
                        ' receives Nothing rather than an empty string for a quotation without
                        ' one.
                        If oRes.Fields.Item("agence").Value.ToString() <> "" Then
                            BLCardCode = oRes.Fields.Item("agence").Value.ToString()
                        Else
                            BLCardCode = Nothing
                        End If

                    Else
                        BLCardCode = Nothing
                    End If
                Else
                    BLCardCode = ""
                End If

                'AJOUT CONTRAT DE VENTE (LOCATION)
                If CType(oItems.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value = "L" Then 'c'est une location (ok)

                    ' For IXVINOR_FAssREND, every row of gSelFE is processed, not only the
                    ' selected ones. The "Ancien équipement" column gives the contract number and
                    ' column 0 gives the value passed as NumBL.
                    If form.TypeEx = "IXVINOR_FAssREND" Then
                        For row As Integer = 0 To oGridDone.Rows.Count - 1
                            NumContrat = oGridDone.DataTable.GetValue("Ancien équipement", row)
                            NumBL = oGridDone.DataTable.GetValue(0, row)
                            ' A False return stops the whole renewal. The status message is built
                            ' from SBOTools.LastErrorString and LastErrorSource rather than from
                            ' the DI API's last error.
                            If Not ModifFEetGarantie(pFormUID, NumBL, BLCardCode, oAnnulDeal, NumContrat) Then
                                'MAJ du BL Client KO
                                SBOTools.SetStatusBarMessage("LocaOne : " & "frmAssistantRenouvellement_ValidationBL : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                                SBOTools.AddLog("frmAssistantRenouvellement_ValidationBL : RollBack effectué", 3)
                                waiter.Close()
                                Exit Sub
                            End If
                            SBOTools.AddLog("Renouvellement_ValidationFE : Mise à jour de la FE et du contrat de garantie effectuée", 5)
                        Next
                    Else

                        SBOTools.AddLog("Renouvellement_ValidationBL : Mise à jour de la FE et du contrat de garantie ", 4)
                        ' Finds the equipment cards (OINS) whose item code and internal serial
                        ' match a serial line (SRI1/OSRI) with BaseType 15 and a BaseEntry among
                        ' the selected delivery notes. Matches are limited to item groups whose
                        ' name starts with A, IMO or OCC. The '@*@' separator keeps pairs apart in
                        ' the joined key: item AB with serial C gives AB@*@C, which differs from
                        ' A@*@BC.
                        sSQLfin = "SELECT insID, internalSN FROM OINS WHERE (ItemCode+'@*@'+internalSN) IN " + _
                        "(SELECT SRI1.ItemCode+'@*@'+OSRI.IntrSerial " + _
                        "FROM SRI1 INNER JOIN OSRI ON OSRI.ItemCode=SRI1.ItemCode AND OSRI.SysSerial=SRI1.SysSerial " + _
                        "INNER JOIN OITM ON OITM.ItemCode=SRI1.ItemCode " + _
                        "INNER JOIN OITB ON OITB.ItmsGrpCod=OITM.ItmsGrpCod " + _
                        "WHERE (SRI1.BaseType = 15) AND " + _
                        "(OITB.ItmsGrpNam LIKE 'A%' OR OITB.ItmsGrpNam LIKE 'IMO%' OR OITB.ItmsGrpNam LIKE 'OCC%') AND " + _
                        "SRI1.BaseEntry in ("
                        ' Appends each selected DocEntry followed by a comma. Example: 120 and 135
                        ' give "in (120,135,".
                        For i As Integer = 0 To (oGridTodo.Rows.SelectedRows.Count - 1)
                            sSQLfin &= oGridTodo.DataTable.GetValue(0, CType(form.Items.Item("gSelection").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString() & ","
                        Next i

                        ' Drops the trailing comma and closes both the IN list and the subquery,
                        ' giving "in (120,135))".
                        sSQLfin = sSQLfin.Substring(0, sSQLfin.Length - 1) & "))"

                        SBOTools.AddLog(sSQLfin, 6)

                        oRes.DoQuery(sSQLfin)
                        Do Until oRes.EoF
                            ' Outside the deal form, each equipment card's insID goes in the NumBL
                            ' position, and -1 takes the place of the old contract number used by
                            ' the deal path.
                            If Not ModifFEetGarantie(pFormUID, oRes.Fields.Item("insID").Value, BLCardCode, oAnnulDeal, -1) Then
                                'MAJ du BL OT KO
                                SBOTools.SetStatusBarMessage("LocaOne : " & "frmAssistantRenouvellement_ValidationBL : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                                SBOTools.AddLog("frmAssistantRenouvellement_ValidationBL : RollBack effectué", 3)
                                waiter.Close()
                                Exit Sub
                            End If
                            SBOTools.AddLog("Renouvellement_ValidationBL : Mise à jour de la FE et du contrat de garantie pour " & _
                                            oRes.Fields.Item("insID").Value.ToString(), 5)
                            oRes.MoveNext()
                        Loop
                    End If

                    '7. CREATION DES CONTRATS DE VENTE + MODIFICATION DU SUIVI RENOUVELLEMENT SO
                    'Ajout du contrat de vente AVEC types de lignes EQUIPEMENTS
                    SBOTools.AddLog("Renouvellement_ValidationBL : Creation du contrat de service (Location)", 4)

                    ' Données entête
                    oAnnulDeal.BaseContractID = SBOTools.GetValDataSource(pFormUID, "NumContrat", True)
                    oAnnulDeal.AncienSuiviRen = frmAssistantRenouvellement_AncienSuiviRen
                    UpdContrat = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
                    ' Remarks begin with the renewed contract number, followed by a carriage
                    ' return and the user's remarks from the form.
                    UpdContrat.Remarks = "Renouvellement du contrat n°" & SBOTools.GetValDataSource(pFormUID, "NumContrat", True) & Chr(13) & SBOTools.GetValDataSource(pFormUID, "Remarques", True)
                    UpdContrat.ContractTemplate = SBOTools.GetValDataSource(pFormUID, "ModeleCon", True)
                    UpdContrat.ServiceType = SAPbobsCOM.BoServiceTypes.cn_Service
                    UpdContrat.Status = SAPbobsCOM.BoSvcContractStatus.csOpen
                    UpdContrat.StartDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateDeb"))
                    UpdContrat.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                    ' At creation, U_IXVINOR_FININIT and U_IXVINOR_FINCTR both take the same end
                    ' date as EndDate.
                    UpdContrat.UserFields.Fields.Item("U_IXVINOR_FININIT").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                    UpdContrat.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                    UpdContrat.CustomerCode = frmAssistantRenouvellement_CardCode
                    UpdContrat.UserFields.Fields.Item("U_IXVINOR_TermEchu").Value = SBOTools.GetValDataSource(pFormUID, "TermEchu", True)
                    SaveRIBData(UpdContrat, SBOTools.GetValDataSource(pFormUID, "RIB", True), SBOTools.GetValDataSource(pFormUID, "RUM", True))

                    UpdContrat.UserFields.Fields.Item("U_TypeLoc").Value = SBOTools.GetValDataSource(pFormUID, "TypeLoc", True)
                    ' Owner is assigned only when a value is selected and that value is not 0, so
                    ' an empty or zero choice keeps the object's default owner.
                    If CType(form.Items.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected IsNot Nothing Then
                        If CType(CType(form.Items.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected, SAPbouiCOM.ValidValue).Value <> 0 Then
                            UpdContrat.Owner = CType(form.Items.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected.Value
                        End If
                    End If

                    '3. AJOUT FE DANS LE CONTRAT
                    SBOTools.AddLog("Renouvellement_ValidationBL : Ajout des fiches équipements", 4)
                    ' Uses the same matching as the earlier equipment-card query, but also reads
                    ' the fields that are copied onto the contract lines.
                    sSQLfin = "SELECT InsID, InternalSN, ItemCode, ItemName, ItemGroup, manufSN  FROM OINS" + _
                            " WHERE (ItemCode+'@*@'+internalSN) IN " + _
                            "(SELECT SRI1.ItemCode+'@*@'+OSRI.IntrSerial " + _
                            "FROM SRI1 INNER JOIN OSRI ON OSRI.ItemCode=SRI1.ItemCode AND OSRI.SysSerial=SRI1.SysSerial " + _
                            "INNER JOIN OITM ON OITM.ItemCode=SRI1.ItemCode " + _
                            "INNER JOIN OITB ON OITB.ItmsGrpCod=OITM.ItmsGrpCod " + _
                            "WHERE (SRI1.BaseType = 15) AND " + _
                            "(OITB.ItmsGrpNam LIKE 'A%' OR OITB.ItmsGrpNam LIKE 'IMO%' OR OITB.ItmsGrpNam LIKE 'OCC%') AND " + _
                            "SRI1.BaseEntry in("
                    For i As Integer = 0 To (CType(form.Items.Item("gSelection").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Count - 1)
                        sSQLfin &= CType(form.Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.GetValue(0, CType(form.Items.Item("gSelection").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString() & ","
                    Next i

                    sSQLfin = sSQLfin.Substring(0, sSQLfin.Length - 1) & "))"

                    SBOTools.AddLog(sSQLfin, 6)

                    oRes.DoQuery(sSQLfin)
                    ' idx counts the cards actually stored in fins during the loop below. That
                    ' count, not the array length, later bounds the EVTFE inserts.
                    ReDim fins(oRes.RecordCount)
                    idx = 0

                    ' A new contract object already holds one line, so each record fills the
                    ' current line, and Lines.Add runs only when another record follows; adding
                    ' after every row would leave an empty last line. Each InsID is also
                    ' registered on oAnnulDeal as an equipment-card element.
                    Do Until oRes.EoF
                        oAnnulDeal.AddElements(oRes.Fields.Item("InsID").Value, clsAnnulation.enTypeElement.FicheEquipement)
                        UpdContrat.Lines.InternalSerialNum = oRes.Fields.Item("InternalSN").Value
                        UpdContrat.Lines.ItemCode = oRes.Fields.Item("ItemCode").Value
                        UpdContrat.Lines.ItemName = oRes.Fields.Item("ItemName").Value
                        UpdContrat.Lines.ItemGroup = oRes.Fields.Item("ItemGroup").Value
                        UpdContrat.Lines.ManufacturerSerialNum = oRes.Fields.Item("manufSN").Value
                        fins(idx) = oRes.Fields.Item("InsID").Value
                        idx = idx + 1
                        oRes.MoveNext()
                        If Not oRes.EoF Then
                            UpdContrat.Lines.Add()
                        End If
                    Loop
                    'Ajoute le nouveau contrat de location
                    ErrCode = UpdContrat.Add()

                    ' A failed Add rolls back everything, including the equipment card and
                    ' warranty updates above. On success, GetNewObjectKey gives the new
                    ' ContractID, which is kept in NCFE and on oAnnulDeal.
                    If ErrCode <> 0 Then
                        SBOcomp.GetLastError(RetCode, ErrMsg)
                        SBOTools.SetStatusBarMessage("LocaOne : " & "Impossible de créer le contrat de service de location ! Err#" & RetCode.ToString() & ":" & ErrMsg, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        SBOTools.AddLog("frmAssistantRenouvellement_ValidationBL : RollBack effectué", 3)
                        waiter.Close()
                        Exit Sub
                    Else
                        NCFE = SBOcomp.GetNewObjectKey()
                        oAnnulDeal.ColNewCS.Add(NCFE)
                    End If

                    '8. MODIFICATION DE NOUVEAU CONTRAT RENOUVELE AVEC INDICATION DE CONTRAT DE RENOUVELLEMENT
                    SBOTools.AddLog("Renouvellement_ValidationBL : Mise à jour du contrat renouvellé", 4)
                    ' The old contract is linked to the new one and its U_IXVINOR_SUIVIREN is set
                    ' to '-'. This runs inside the transaction, so a later rollback undoes it.
                    sSQLfin = "UPDATE OCTR SET U_IXVINOR_CTRREN=" + NCFE.ToString() + ", U_IXVINOR_SUIVIREN='-' WHERE ContractID=" + CInt(SBOTools.GetValDataSource(pFormUID, "NumContrat", True)).ToString()

                    SBOTools.AddLog("Renouvellement_ValidationBL : " & sSQLfin, 6)
                    oRes.DoQuery(sSQLfin)

                    ' Writes one EVTFE event per equipment card of the new contract. Each event
                    ' points to the new ContractID in U_ContractID and carries the customer, the
                    ' date as yyyyMMdd, the time as HHmm, nature 11, the user and the machine
                    ' name.
                    For iNew As Integer = 0 To idx - 1

                        'Création nouvel événement
                        SBOTools.AddLog("Renouvellement_ValidationBL : Création d'un enregistrement dans IXVINOR_LOCAONE_EVTFE", 4)
                        ' code and name both take the highest numeric code plus one, or '0' when
                        ' the table is empty. Example: a highest code of 41 gives 42 for both.
                        ' Because the value is computed inside the same INSERT ... SELECT,
                        ' successive inserts in this loop get consecutive codes.
                        sSQLfin = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) " + _
                            "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & fins(iNew).ToString() & ", "

                        sSQLfin &= "'" & StrClean(frmAssistantRenouvellement_CardCode) & "', "
                        sSQLfin &= "'" & Format(Now, "yyyyMMdd") & "',"
                        sSQLfin &= "'" & Format(Now, "HHmm") & "'," 'heure
                        sSQLfin &= "11," 'DmndMS
                        sSQLfin &= "''," 'U_Date1
                        sSQLfin &= "''," 'U_Libelle1
                        sSQLfin &= "''," 'U_Libelle2
                        sSQLfin &= "''," 'U_Libelle3
                        sSQLfin &= "''," 'U_Libelle4
                        sSQLfin &= "'" & StrClean(SBOcomp.UserName) & "',"
                        sSQLfin &= "'" & StrClean(My.Computer.Name) & "',"
                        sSQLfin &= NCFE.ToString()
                        sSQLfin &= " FROM [@IXVINOR_LOCAONE_EVTFE]"

                        SBOTools.AddLog("Renouvellement_ValidationBL : " & sSQLfin, 6)
                        oRes.DoQuery(sSQLfin)
                        ' Called once per inserted event, right after its insert and before the
                        ' next one runs.
                        oAnnulDeal.AddLastEvtFE()
                    Next

                    SBOTools.AddLog("Renouvellement_ValidationBL : Création d'un événement dans IXVINOR_LOCAONE_EVTCS", 4)
                    ' Writes a single EVTCS event for the new contract, numbered the same way as
                    ' the EVTFE rows. U_Libelle1 carries the number of the renewed contract.
                    sSQLfin = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " + _
                            "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & NCFE.ToString() & ", "

                    sSQLfin &= "'" & StrClean(frmAssistantRenouvellement_CardCode) & "', " 'U_Cardcode
                    sSQLfin &= "'" & Format(Now, "yyyyMMdd") & "'," 'Date d'enregistrement
                    sSQLfin &= "'" & Format(Now, "HHmm") & "',"
                    sSQLfin &= "11," 'DmndMS
                    sSQLfin &= "''," 'U_Date1
                    sSQLfin &= "'" & StrClean(SBOTools.GetValDataSource(pFormUID, "NumContrat", True)) & "'," 'U_Libelle1
                    sSQLfin &= "''," 'U_Libelle2
                    sSQLfin &= "''," 'U_Libelle3
                    sSQLfin &= "''," 'U_Libelle4
                    sSQLfin &= "'" & StrClean(SBOcomp.UserName) & "',"
                    sSQLfin &= "'" & StrClean(My.Computer.Name) & "'"
                    sSQLfin &= " FROM [@IXVINOR_LOCAONE_EVTCS]"

                    SBOTools.AddLog("Renouvellement_ValidationBL : " & sSQLfin, 6)
                    oRes.DoQuery(sSQLfin)
                    oAnnulDeal.AddLastEvtCS()

                    SBOTools.AddLog("Renouvellement_ValidationBL : Création du contrat effectuée", 5)

                    SBOTools.AddLog("Renouvellement_ValidationBL : Modification de la date du contrat (Bug DI API)", 4)
                    ' Reloads the new contract and saves it again to rewrite its end date, its
                    ' line end dates and, for the deal form, its description.
                    UpdContrat.GetByKey(NCFE)

                    If form.TypeEx = "IXVINOR_FAssREND" Then
                        'si deal de fin de contrat, durée du contrat deal seulement
                        DureeInitiale = SBOTools.GetSelect("Select isnull(U_DureeTotale, 0) FROM [@IXVINOR_DEALFE] where Code = '" & StrClean(CType(CType(SBOforms.Item(pFormUID).DataSources.UserDataSources, SAPbouiCOM.UserDataSources).Item("TypeEng"), SAPbouiCOM.UserDataSource).ValueEx) & "'")

                        DureeFact = SBOTools.GetSelect("Select isnull(U_DureeInitiale, 0) FROM [@IXVINOR_DEALFE] where Code = '" & StrClean(CType(CType(SBOforms.Item(pFormUID).DataSources.UserDataSources, SAPbouiCOM.UserDataSources).Item("TypeEng"), SAPbouiCOM.UserDataSource).ValueEx) & "'")

                        Duree = CInt(CType(CType(SBOforms.Item(pFormUID).DataSources.UserDataSources, SAPbouiCOM.UserDataSources).Item("Duree"), SAPbouiCOM.UserDataSource).Value)
                        DureeSuppl = Duree

                        ' The text depends on whether the already billed duration plus Duree stays
                        ' within the total. Example: total 60, billed 48, Duree 12 gives 48+12=60,
                        ' so the text says 12 mois fermes. Duree 18 gives 66, which exceeds 60, so
                        ' DureeSuppl becomes 60-48=12 and the text reads 18 mois dont 12 mois
                        ' fermes.
                        If xVal(CType(CType(SBOforms.Item(pFormUID).DataSources.UserDataSources, SAPbouiCOM.UserDataSources).Item("DureeFact"), SAPbouiCOM.UserDataSource).Value) + Duree <= DureeInitiale Then
                            UpdContrat.Description = "Location full service " & Duree.ToString() & " mois fermes (Renouvellement)"
                        Else
                            DureeSuppl = CInt(DureeInitiale - xVal(CType(CType(SBOforms.Item(pFormUID).DataSources.UserDataSources, SAPbouiCOM.UserDataSources).Item("DureeFact"), SAPbouiCOM.UserDataSource).Value))
                            UpdContrat.Description = "Location full service " & Duree.ToString() & _
                                                            " mois dont " & DureeSuppl.ToString() & " mois fermes (Renouvellement)"
                        End If

                    End If
                    UpdContrat.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))

                    ' Any line ending later than the header end date is pulled back to it, so no
                    ' line outlasts the contract.
                    For i2 As Integer = 0 To UpdContrat.Lines.Count - 1
                        UpdContrat.Lines.SetCurrentLine(i2)
                        If UpdContrat.Lines.EndDate > UpdContrat.EndDate Then
                            UpdContrat.Lines.EndDate = UpdContrat.EndDate
                        End If
                    Next i2

                    ' A failing update here also rolls back the contract creation, the events and
                    ' the old contract link written above.
                    ErrCode = UpdContrat.Update()

                    If ErrCode <> 0 Then
                        SBOcomp.GetLastError(RetCode, ErrMsg)
                        SBOTools.SetStatusBarMessage("LocaOne : " & "Impossible de mettre à jour la date de fin du contrat, annulation de la mise en service ! Err#" & RetCode.ToString() & ":" & ErrMsg, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        SBOTools.AddLog("frmAssistantRenouvellement_ValidationBL : RollBack effectué", 3)
                        waiter.Close()
                        Exit Sub
                    End If
                    SBOTools.AddLog("Renouvellement_ValidationBL : Modification du contrat effectuée", 5)

                    'Mise à jour des ZU du ou des BL
                    SBOTools.AddLog("Renouvellement_ValidationBL : Mise à jour des ZU du/des BL", 4)

                    ' Each selected delivery note is reloaded with a fresh Documents object before
                    ' being flagged. A failing update rolls back the whole renewal.
                    For i As Integer = 0 To (oGridTodo.Rows.SelectedRows.Count - 1)
                        oBL = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDeliveryNotes)
                        DocEntryBL = oGridTodo.DataTable.GetValue(0, oGridTodo.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString()
                        oBL.GetByKey(DocEntryBL)
                        'valeur domaine MES = O --> Renouvellé / valeur enum datable = N
                        oBL.UserFields.Fields.Item("U_IXVINOR_MES").Value = "O"
                        ErrCode = oBL.Update()

                        If ErrCode <> 0 Then
                            'MAJ du BL OT KO
                            SBOcomp.GetLastError(RetCode, ErrMsg)
                            SBOTools.SetStatusBarMessage("LocaOne : " & "Impossible de mettre à jour le BL! Annulation du renouvellement Err#" & RetCode.ToString() & ":" & ErrMsg, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            SBOTools.AddLog("frmAssistantRenouvellement_ValidationBL : RollBack effectué", 3)
                            waiter.Close()
                            Exit Sub
                        End If
                        SBOTools.AddLog("Renouvellement_ValidationBL : Modification du BL effectuée (DocEntry=" & DocEntryBL & ")", 5)
                    Next

                    SBOTools.AddLog("Renouvellement_ValidationBL : Modification du/des BL effectuée", 5)

                    SBOTools.AddLog("Renouvellement_ValidationBL : Modification du contrat effectuée", 5)

                    'Mise à jour contrat service
                    SBOTools.AddLog("Renouvellement_ValidationBL : Ajout d'une extention de contrat dans IXVINOR_ContratService", 4)
                    ' Adds one row to the IXVINOR_ContratService user table, with the new
                    ' ContractID as both Code and Name. With DealForm False, the fields come from
                    ' the form: the alert date goes through DStr2Date and the quotation number
                    ' comes from frmAssistantRenouvellement_DevisModele_DocNum.
                    oCS = SBOcomp.UserTables.Item("IXVINOR_ContratService")
                    oCS.Code = NCFE
                    oCS.Name = NCFE

                    If DealForm Then
                        oCS.UserFields.Fields.Item("U_AlerteTxt").Value = ""
                        oCS.UserFields.Fields.Item("U_AlerteDate").Value = ""
                        oCS.UserFields.Fields.Item("U_FrequQte").Value = ""
                        oCS.UserFields.Fields.Item("U_FrequUnite").Value = "A"
                        oCS.UserFields.Fields.Item("U_JourGen").Value = ""
                        oCS.UserFields.Fields.Item("U_TypeDoc").Value = "F"
                        oCS.UserFields.Fields.Item("U_NumDevis").Value = ""
                        oCS.UserFields.Fields.Item("U_Souche").Value = ""
                    Else
                        oCS.UserFields.Fields.Item("U_AlerteTxt").Value = SBOTools.GetValEditText(pFormUID, "tAlerteTex")
                        oCS.UserFields.Fields.Item("U_AlerteDate").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tAlerteDat"))
                        oCS.UserFields.Fields.Item("U_FrequQte").Value = SBOTools.GetValEditText(pFormUID, "tFrequQte")
                        oCS.UserFields.Fields.Item("U_FrequUnite").Value = SBOTools.GetValComboBox(pFormUID, "cFrequUnit")
                        oCS.UserFields.Fields.Item("U_JourGen").Value = SBOTools.GetValEditText(pFormUID, "tJourGen")
                        oCS.UserFields.Fields.Item("U_TypeDoc").Value = SBOTools.GetValComboBox(pFormUID, "cTypeDoc")
                        oCS.UserFields.Fields.Item("U_NumDevis").Value = frmAssistantRenouvellement_DevisModele_DocNum.ToString()
                        oCS.UserFields.Fields.Item("U_Souche").Value = SBOTools.GetValComboBox(pFormUID, "cSouche")
                    End If

                    If oCS.Add() <> 0 Then
                        SBOTools.SetStatusBarMessage("LocaOne : " & "frmAssistantRenouvellement_Validation : " & SBOcomp.GetLastErrorDescription(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        SBOTools.AddLog("frmAssistantRenouvellement_ValidationBL : RollBack effectué", 3)
                        waiter.Close()
                        Exit Sub
                    End If
                    SBOTools.AddLog("Renouvellement_ValidationBL : Ajout d'une extention de contrat dans IXVINOR_ContratService effectuée", 5)

                    If form.TypeEx = "IXVINOR_FAssREND" Then
                        ' Runs last among the writes, after the new contract exists, and receives
                        ' its key. A False result rolls back everything.
                        If Not frmAssistantRenouvellement_CloseOldContrat_ISS_DEAL(pFormUID, NCFE, oAnnulDeal) Then
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            SBOTools.AddLog("Renouvellement_ValidationBL : RollBack effectué", 3)
                            waiter.Close()
                            Exit Sub
                        End If
                        SBOTools.AddLog("Renouvellement_ValidationBL : Rupture de l'ancien contrat effectuée", 5)
                    End If

                    ' Save and UpdateActivity both run before the commit, so the recorded
                    ' operation belongs to the same transaction as the renewal.
                    frmAssistantRenouvellement_NumOp = oAnnulDeal.Save()

                    Call UpdateActivity(pFormUID, frmAssistantRenouvellement_NumOp)

                    'FINIR LA TRANSACTION
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

                    'Mise à jour du devis modèle (ajout NumContrat dans ChampCHantier)
                    UpdateDevisModeleContractID(CInt(NCFE))
                    waiter.Close()

                    'PROPOSER L'IMPRESSION DES DOCUMENTS
                    SBOTools.AddLog("Renouvellement_ValidationBL : Proposition d'impression de document", 5)
                    ' ResetParam clears the print form settings before this run's values are set.
                    ' The contract is reloaded so that CustomerCode and ContractID come from the
                    ' saved record.
                    frmSelectionModeleContrat.ResetParam()
                    UpdContrat.GetByKey(NCFE)
                    frmSelectionModeleContrat.Operation = oAnnulDeal.NumOperation
                    If DealForm Then
                        If SBOapp.MessageBox("Voulez-vous générer le document ""Contrat de location ponctuelle""?", 1, "Oui", "Non", "") = 1 Then
                            SBOTools.AddLog("Renouvellement_ValidationBL : Impression de document (Contrat de loc Ponctuelle)", 4)
                            frmSelectionModeleContrat.insID = fins
                            frmSelectionModeleContrat.CardCode = UpdContrat.CustomerCode
                            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Contrat
                            frmSelectionModeleContrat.PrefixDoc = "ContratLP"
                            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle de contrat"
                            frmSelectionModeleContrat.ContractID = UpdContrat.ContractID
                            frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                        End If
                    ElseIf SBOapp.MessageBox("Voulez-vous générer le(s) document(s) ""Avenant de renouvellement""?", 1, "Oui", "Non", "") = 1 Then
                        frmSelectionModeleContrat.insID = fins
                        frmSelectionModeleContrat.CardCode = UpdContrat.CustomerCode
                        frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                        frmSelectionModeleContrat.PrefixDoc = "Av_Renouv"
                        frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                        frmSelectionModeleContrat.ContractID = UpdContrat.ContractID
                        If SBOapp.MessageBox("Voulez-vous générer le document ""Autorisation de prélèvement""?", 1, "Oui", "Non", "") = 1 Then
                            SBOTools.AddLog("Renouvellement_ValidationBL :  Impression de document (Avenant de renouvellement & Autorisation de prélèvement)", 4)
                            frmSelectionModeleContrat.frmSelectionModeleContrat_Load(True)
                        Else
                            SBOTools.AddLog("Renouvellement_ValidationBL :  Impression de document (Avenant de renouvellement)", 4)
                            frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                        End If
                    ElseIf SBOapp.MessageBox("Voulez-vous générer le document ""Autorisation de prélèvement""?", 1, "Oui", "Non", "") = 1 Then
                        SBOTools.AddLog("Renouvellement_ValidationBL : Impression de document (Autorisation de prélèvement)", 4)
                        frmSelectionModeleContrat.insID = Nothing
                        frmSelectionModeleContrat.CardCode = UpdContrat.CustomerCode
                        frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.AutorisationDePrelevement
                        frmSelectionModeleContrat.ContractID = UpdContrat.ContractID
                        frmSelectionModeleContrat.PrefixDoc = "AutorisPrelev"
                        frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'autorisation de prélèvement"
                        frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                    End If

                    SBOTools.AddLog("Renouvellement_ValidationBL : Corrige le prochain numéro de contrat de service", 5)

                    ' Runs after the commit, so a failure here only produces a message; the
                    ' renewal itself stays saved.
                    If Not SBOTools.CorrectServiceContractNextKey() Then
                        SBOTools.SetStatusBarMessage("LocaOne : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        SBOapp.MessageBox("Le renouvellement a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.")
                    Else
                        SBOTools.SetStatusBarMessage("LocaOne : " & "Renouvellement effectuée.", SAPbouiCOM.BoMessageTime.bmt_Medium, False)
                        SBOapp.MessageBox("Renouvellement effectuée.")
                    End If

                    'Et enfin on ferme la form
                    SBOTools.AddLog("Renouvellement_ValidationBL : Fermeture de la fenêtre de l'assistant", 5)
                    ' The form closes only on this success path. Failures leave it open with the
                    ' entered values.
                    form.Close()
                Else
                    ' A selection other than "L" rolls back the transaction that was already
                    ' started, including the quotation update made above, and the user is told
                    ' this case is not handled.
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    SBOapp.MessageBox("Désolé, le renouvellement depuis une Fiche d'Equipement n'est actuellement pas gérée.")
                End If
            Catch ex As Exception
                ' Shows the exception message and stack trace. The rollback is conditional because
                ' the exception may be raised after the commit.
                SBOTools.SetStatusBarMessage("LocaOne : " & "frmAssistantRenouvellement_ValidationBL : " & ex.Message & vbNewLine & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                If SBOTools.InTransaction Then
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                End If
                SBOTools.AddLog("frmAssistantRenouvellement_ValidationBL : RollBack effectué", 3)
                waiter.Close()
            End Try
        ElseIf ErrSaisie.Contains("(Err)") Then
            SBOapp.MessageBox("Veuillez renseigner une information correcte dans le champ " & ErrSaisie.Replace("(Err)", ""))
            SBOTools.AddLog("Renouvellement_ValidationBL : Erreur : les champs ne sont pas correctement renseigné", 4)
        Else
            SBOapp.MessageBox("Veuillez renseigner une information dans le champ " & ErrSaisie)
            SBOTools.AddLog("Renouvellement_ValidationBL : Erreur : la saisie est incomplète", 4)
        End If
        ' Closes the waiter on the input-error paths and after the Try block, which has already
        ' closed it on its own exits.
        waiter.Close()

    End Sub

End Module
