Imports Xunit
Imports LorriNo
Imports SAPbouiCOM
Imports LocaOne

' The service jobs run from their menus as the user goes through their wizards: Mise en service
' (a contract from a delivery note, an equipment card or a warranty contract), Renouvellement (a new
' contract after the old one, also replacing committed equipment),
' Demande de location ponctuelle (a draft contract request),
' Réintégration en stock (cards back to the internal customer).
<Collection("CompanyDb")>
Public Class ServiceJobsTests
    Implements IDisposable

    ' What lives as long as the program's process, forgotten between the tests' sessions.
    Private Shared Sub EndProcess()
        SBOTools.colBackupLinkServiceContract.Clear()
        SBOTools.colBackupLinkCustomerEquipmentCard.Clear()
        frmDevis.colFormsDevis.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        EndProcess()
    End Sub

    Private Shared Sub Sql(ByVal pSql As String)
        SAPbobsCOM.CompanyDb.Execute(SAPbobsCOM.CompanyDb.Connection, pSql)
    End Sub

    Private Shared Function Val(ByVal pSql As String) As String
        Return CStr(SBOTools.GetSelect(pSql))
    End Function

    ' The session, then a customer and its salesperson, delivery address, payment terms; a serial
    ' machine (group A) with its rental and maintenance items and their prices; delivery note 1001
    ' of that machine and its equipment card 10; a 36-month rental template; an invoice series; a
    ' site of the customer; an activity of subject "Mise en service".
    Private Shared Sub Open()
        TestSession.Open()
        ' A new process: no contract or card left delinked, no quotation form left to update.
        EndProcess()
        Sql("UPDATE [@IXVINOR_LOCAONE_PARAMS] SET U_GrpDelnk=100, U_ClientInt='C0001' WHERE Code='1'")
        Sql("INSERT INTO [@IXVINOR_AGENCESINT] (Code, Name) VALUES ('A1', 'Agence 1')")
        Sql("INSERT INTO OCRD (CardCode, CardName, CardType, ListNum, SlpCode, ShipToDef) VALUES ('C001', 'Client Un', 'C', 1, 1, 'LIV')")
        Sql("INSERT INTO OSLP (SlpCode, SlpName) VALUES (1, 'Vendeur')")
        Sql("INSERT INTO CRD1 (CardCode, Address, AdresType, City) VALUES ('C001', 'LIV', 'S', 'Lyon')")
        Sql("INSERT INTO OPYM (PayMethCod, Descript) VALUES ('VIR', 'Virement')")
        Sql("INSERT INTO CRD2 (CardCode, PymCode) VALUES ('C001', 'VIR')")
        Sql("INSERT INTO OCTG (GroupNum, PymntGroup) VALUES (1, 'Cl 30 jours')")
        Sql("INSERT INTO OITB (ItmsGrpCod, ItmsGrpNam) VALUES (101, 'A-Machines')")
        Sql("INSERT INTO OITM (ItemCode, ItemName, ItmsGrpCod, ManSerNum, U_IXVINOR_ArtLoc, U_IXVINOR_ArtEnt) VALUES ('MACH1', 'Machine un', 101, 'Y', 'LOC1', 'ENT1')")
        Sql("INSERT INTO OITM (ItemCode, ItemName, ItmsGrpCod) VALUES ('LOC1', 'Location machine', 101)")
        Sql("INSERT INTO OITM (ItemCode, ItemName, ItmsGrpCod) VALUES ('ENT1', 'Entretien machine', 101)")
        Sql("INSERT INTO ITM1 (ItemCode, PriceList, Price) VALUES ('LOC1', 1, 100)")
        Sql("INSERT INTO ITM1 (ItemCode, PriceList, Price) VALUES ('ENT1', 1, 20)")
        Sql("INSERT INTO ODLN (DocEntry, DocNum, CardCode, CardName, CANCELED, BPChCode) VALUES (1, 1001, 'C001', 'Client Un', 'N', 'C001')")
        Sql("INSERT INTO DLN1 (DocEntry, LineNum, ItemCode, Quantity) VALUES (1, 0, 'MACH1', 1)")
        Sql("INSERT INTO OSRI (SysSerial, ItemCode, IntrSerial) VALUES (1, 'MACH1', 'SN1')")
        Sql("INSERT INTO SRI1 (ItemCode, SysSerial, BaseType, BaseEntry) VALUES ('MACH1', 1, 15, 1)")
        Sql("INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN) VALUES (10, 'C001', 'Client Un', 'MACH1', 'Machine un', 'SN1')")
        Sql("INSERT INTO OCTT (TmpltName, Duration, U_TypeLoc, U_IXVINOR_FQte, U_IXVINOR_FUnite, U_IXVINOR_TypeDoc, U_IXVINOR_Souche) VALUES ('LLD36', 36, 'L', '1', 'M', 'F', '10')")
        Sql("INSERT INTO OCTT (TmpltName, Duration, U_TypeLoc) VALUES ('LP3', 3, 'C')")
        Sql("INSERT INTO NNM1 (Series, ObjectCode, SeriesName) VALUES (10, '13', 'FACT')")
        Sql("INSERT INTO [@IXVINOR_CHANTIERS] (Code, Name, U_Nom, U_CodeCli, U_Ville) VALUES ('1', '1', 'Site A', 'C001', 'Lyon')")
        Sql("INSERT INTO OCLS (Code, Name) VALUES (1, 'Mise en service')")
        Sql("INSERT INTO OCLG (ClgCode, CardCode, CntctSbjct) VALUES (1, 'C001', 1)")
    End Sub

    ' Mise en service LLD from its menu: delivery note 1001 chosen with activity 1.
    Private Shared Function StartMES() As Form
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_AssMES")
        Dim f As Form = SBOTools.SBOapp.Forms.ActiveForm
        CType(f.Items.Item("cTypeSelec").Specific, ComboBox).Select("L", BoSearchKey.psk_ByValue)
        Host.ClickCell(f, "gSelection", "N° BL", 0)
        Host.Type(f, "tClgCode", "1")
        Return f
    End Function

    ' Panes 2 to 4: site, template (which fills the end date, frequency and series), generation
    ' day, manager; the file is complete; the model quotation as proposed, with its salesperson
    ' (unless left out), delivery address and department, payment method and terms.
    Private Shared Sub FillMES(ByVal f As Form, ByVal pCommercial As String)
        ToQuotation(f)
        Quotation(f, pCommercial)
        Assert.Equal("Terminer", CType(f.Items.Item("bSuivant").Specific, Button).Caption)
    End Sub

    ' The model quotation's pane: salesperson pCommercial (none when ""), delivery address,
    ' department, payment method and terms.
    Private Shared Sub Quotation(ByVal f As Form, ByVal pCommercial As String)
        If pCommercial <> "" Then Host.Type(f, "cCommercia", pCommercial)
        Host.Type(f, "cAdrLiv", "LIV")
        Host.Type(f, "tDepLiv", "69")
        Host.Type(f, "cModPay", "VIR")
        Host.Type(f, "cCdtPay", "1")
    End Sub

    ' Panes 2 and 3 up to the model quotation's pane.
    Private Shared Sub ToQuotation(ByVal f As Form)
        f.Items.Item("bSuivant").Click()
        Host.Type(f, "tNom", "Site A")
        Host.Type(f, "cModeleCon", "LLD36")
        Host.Type(f, "tJourGen", "5")
        Host.Type(f, "cOwner", "0")
        f.Items.Item("bSuivant").Click()
        f.Items.Item("bSuivant").Click()
    End Sub

    ' Terminer on the last pane, confirmed; no amendment (or contract), no direct debit
    ' authorisation printed, unless answered 1 (Oui).
    Private Shared Sub Terminer(ByVal f As Form, Optional ByVal pAvenant As Integer = 2, Optional ByVal pPrelevement As Integer = 2)
        Host.QueueAnswer(1)
        Host.QueueAnswer(pAvenant)
        Host.QueueAnswer(pPrelevement)
        f.Items.Item("bSuivant").Click()
    End Sub

    <Fact>
    Public Sub MiseEnService_LLD_from_a_delivery_note_makes_the_contract()
        Open()
        Dim f As Form = StartMES()
        FillMES(f, "1")
        Terminer(f)

        Assert.Equal("Mise en service effectuée.", Host.Messages.Last)
        Assert.Equal("C001|LLD36|L|Site A", Val("SELECT CstmrCode || '|' || CntrcTmplt || '|' || U_TypeLoc || '|' || Remarks2 FROM OCTR WHERE Status='A'"))
        Assert.Equal(CDate(Today.AddMonths(36).AddDays(-1)), CDate(Val("SELECT U_IXVINOR_FINCTR FROM OCTR")))
        Assert.Equal("10|SN1", Val("SELECT InsID || '|' || InternalSN FROM CTR1 WHERE ContractID=1"))
        ' The model quotation: rental and maintenance lines at the customer's prices.
        Assert.Equal("120", Val("SELECT DocTotal FROM OQUT WHERE U_IXVINOR_ContractID=1"))
        Assert.Equal("1|M|F|5|10", Val("SELECT U_FrequQte || '|' || U_FrequUnite || '|' || U_TypeDoc || '|' || U_JourGen || '|' || U_Souche FROM [@IXVINOR_CONTRATSERVICE] WHERE Code='1' AND U_NumDevis=(SELECT DocEntry FROM OQUT)"))
        Assert.Equal("Site A" & vbCr, Val("SELECT U_IXVINOR_HistoChantier FROM OINS WHERE insID=10"))
        Assert.Equal("O", Val("SELECT U_IXVINOR_MES FROM ODLN WHERE DocEntry=1"))
        Assert.Equal("1|1", Val("SELECT (SELECT U_Nature FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=1) || '|' || (SELECT U_Nature FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_insID=10)"))
        Assert.Equal("2", Val("SELECT COUNT(*) FROM [@IXVINOR_ELEMENTSANNULE] WHERE U_IDOperation=(SELECT U_IdOperation FROM [@IXVINOR_DATAANNULATION])"))
    End Sub

    <Fact>
    Public Sub MiseEnService_proposes_the_customer_s_own_salesperson_address_terms_and_market()
        Open()
        ' Other salespersons, addresses, terms and markets listed before or between the customer's own.
        Sql("INSERT INTO OSLP (SlpCode, SlpName) VALUES (2, 'Alice'), (3, 'Bruno')")
        Sql("INSERT INTO CRD1 (CardCode, Address, AdresType, City) VALUES ('C001', 'AUTRE', 'S', 'Paris')")
        Sql("INSERT INTO OCTG (GroupNum, PymntGroup) VALUES (2, 'Cl 60 jours')")
        Sql("INSERT INTO [@MARCHE] (Code, Name) VALUES ('M1', 'Public'), ('M2', 'Prive')")
        Sql("UPDATE OCRD SET U_IXVINOR_CntModPay='VIR', U_IXVINOR_CntCdtPay='1' WHERE CardCode='C001'")
        Sql("UPDATE ODLN SET U_Marche='M2' WHERE DocEntry=1")
        Dim f As Form = StartMES()
        ToQuotation(f)
        Host.Type(f, "tDepLiv", "69")
        Terminer(f)
        Assert.Equal("1|LIV|VIR|1|M2", Val("SELECT SlpCode || '|' || ShipToCode || '|' || PeyMethod || '|' || GroupNum || '|' || U_MARCHE FROM OQUT"))
    End Sub

    <Fact>
    Public Sub MiseEnService_LLD_from_a_delivery_note_is_cancelled()
        Open()
        Dim f As Form = StartMES()
        FillMES(f, "1")
        Terminer(f)
        TestSession.Annuler()
        Assert.Equal("Annulation de l'opération effectuée avec succés.", Host.Messages.Last)
        ' The contract ended, its model quotation closed, the delivery note free again, the card's site history gone.
        Assert.Equal("T|C|N|Y", Val("SELECT (SELECT Status FROM OCTR WHERE ContractID=1) || '|' || (SELECT DocStatus FROM OQUT) || '|' || (SELECT U_IXVINOR_MES FROM ODLN WHERE DocEntry=1) || '|' || (SELECT U_Annule FROM [@IXVINOR_DATAANNULATION])"))
        Assert.Equal("YY|", Val("SELECT (SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTCS]) || (SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTFE]) || '|' || IFNULL(U_IXVINOR_HistoChantier, '') FROM OINS WHERE insID=10"))
    End Sub

    ' The amendment then the direct debit authorisation, both asked for at the end of a
    ' long-term rental from a delivery note: the authorisation's selection follows the
    ' amendment's; both filled and attached to the contract.
    <Fact>
    Public Sub MiseEnService_LLD_amendment_then_direct_debit_authorisation_are_both_attached()
        Open()
        Dim dir As String = Modele("Av.doc", "Document du contrat $[OCTR.ContractID] : $[OINS.internalSN]")
        Dim f As Form = StartMES()
        FillMES(f, "1")
        Terminer(f, 1, 1)
        Assert.Equal("Document du contrat 1 : SN1", ChoisirModele(dir, "Av_MiseEnServ_C001_Cnt1_FE10_"))
        Assert.Equal("Document du contrat 1 : SN1", ChoisirModele(dir, "AutorisPrelev_C001_"))
        Assert.Equal("Av_MiseEnServ|AutorisPrelev", Val("SELECT group_concat(substr(FileName, 1, 13), '|') FROM ATC1 WHERE AbsEntry=(SELECT AtcEntry FROM OCTR WHERE ContractID=1)"))
    End Sub

    ' Mise en service from its menu pMenu, on equipment card 20 (after the placeholder card; at
    ' pClient), and card 21 Ctrl+clicked if pDeuxCartes, activity 1, for customer C001, on site A
    ' with template pModele; for the rental request pDemande if one is given.
    Private Shared Function StartMESCard(ByVal pMenu As String, ByVal pClient As String, ByVal pModele As String, Optional ByVal pDemande As String = "", Optional ByVal pDeuxCartes As Boolean = False) As Form
        Sql("INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN) VALUES (20, '" & pClient & "', 'Client', 'MACH1', 'Machine un', 'SN9')" & If(pDeuxCartes, ", (21, '" & pClient & "', 'Client', 'MACH1', 'Machine un', 'SN8')", ""))
        SBOTools.SBOapp.ActivateMenuItem(pMenu)
        Dim f As Form = SBOTools.SBOapp.Forms.ActiveForm
        If pDemande <> "" Then
            f.Items.Item("cDemande").Click()
            Host.ChooseFromList(f, "tDemande", pDemande)
        End If
        CType(f.Items.Item("cTypeSelec").Specific, ComboBox).Select("E", BoSearchKey.psk_ByValue)
        Dim g As Grid = f.Items.Item("gSelection").Specific
        Dim lTouche As BoModifiersEnum = BoModifiersEnum.mt_None
        For i As Integer = 0 To g.DataTable.Rows.Count - 1
            If CInt(g.DataTable.GetValue(0, i)) >= 20 Then Host.ClickCell(f, "gSelection", "N° de série", i, lTouche) : lTouche = BoModifiersEnum.mt_CTRL
        Next
        Host.Type(f, "tClgCode", "1")
        f.Items.Item("bSuivant").Click()
        Host.ChooseFromList(f, "tCardCode", "C001")
        Host.Type(f, "tNom", "Site A")
        Host.Type(f, "cModeleCon", pModele)
        Host.Type(f, "cOwner", "0")
        Return f
    End Function

    ' Mise en service LLD (or from pMenu with pModele) of card 20 (and 21), the model quotation as proposed.
    Private Shared Sub MESCardLLD(Optional ByVal pMenu As String = "IXVINOR_LocaOne_AssMES", Optional ByVal pModele As String = "LLD36", Optional ByVal pPrelevement As Integer = 2, Optional ByVal pDeuxCartes As Boolean = False)
        Dim f As Form = StartMESCard(pMenu, "C001", pModele, pDeuxCartes:=pDeuxCartes)
        Host.Type(f, "tJourGen", "5")
        f.Items.Item("bSuivant").Click()
        f.Items.Item("bSuivant").Click()
        Quotation(f, "1")
        Terminer(f, 2, pPrelevement)
    End Sub

    <Fact>
    Public Sub MiseEnService_LLD_from_an_equipment_card()
        Open()
        MESCardLLD(pDeuxCartes:=True)
        Assert.Equal("Mise en service effectuée.", Host.Messages.Last)
        Assert.Equal("C001|L|20|SN9,C001|L|21|SN8", Val("SELECT group_concat(CstmrCode || '|' || U_TypeLoc || '|' || InsID || '|' || InternalSN) FROM OCTR INNER JOIN CTR1 ON CTR1.ContractID=OCTR.ContractID"))
        Assert.Equal("1|1", Val("SELECT U_Nature || '|' || U_ContractID FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_insID=20"))
    End Sub

    <Fact>
    Public Sub MiseEnService_LLD_from_an_equipment_card_is_cancelled()
        Open()
        MESCardLLD()
        TestSession.Annuler()
        Assert.Equal("Annulation de l'opération effectuée avec succés.", Host.Messages.Last)
        Assert.Equal("T|C|Y", Val("SELECT (SELECT Status FROM OCTR WHERE ContractID=1) || '|' || (SELECT DocStatus FROM OQUT) || '|' || (SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_insID=20)"))
        Assert.Equal("C001|Client||", Val("SELECT customer || '|' || custmrName || '|' || IFNULL(instLction, '') || '|' || IFNULL(U_IXVINOR_HistoChantier, '') FROM OINS WHERE insID=20"))
    End Sub

    ' Mise en service LP of internal card 20 (and 21). Three panes: the frequency, document type and
    ' series are on the last one.
    Private Shared Sub MESCardLP(Optional ByVal pDemande As String = "", Optional ByVal pContrat As Integer = 2, Optional ByVal pDeuxCartes As Boolean = False)
        Dim f As Form = StartMESCard("IXVINOR_LocaOne_AssMesP", "C0001", "LP3", pDemande, pDeuxCartes)
        f.Items.Item("bSuivant").Click()
        Host.Type(f, "cTypeDoc", "F")
        Host.Type(f, "cSouche", "10")
        Assert.Equal("Terminer", CType(f.Items.Item("bSuivant").Specific, Button).Caption)
        Terminer(f, pContrat)
    End Sub

    ' The merge functions and the template folders, with template pModele holding pTexte.
    Private Shared Function Modele(ByVal pModele As String, ByVal pTexte As String) As String
        TestSession.MergeFunctions()
        Return TestSession.TemplateFolders(pModele, pTexte)
    End Function

    ' At the end of the wizard, in the selection form that opened, its one template chosen; the
    ' text of the document made, named pPrefixe….
    Private Shared Function ChoisirModele(ByVal pDir As String, ByVal pPrefixe As String) As String
        Dim sel As Form = SBOTools.SBOapp.Forms.ActiveForm
        Host.ClickCell(sel, "Matrix", "Fichier", 1)
        sel.Items.Item("bOk").Click()
        Dim made() As String = IO.Directory.GetFiles(IO.Path.Combine(pDir, "docs"), pPrefixe & "*.doc")
        Using wd = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(made(0), False)
            Return wd.MainDocumentPart.Document.Body.InnerText
        End Using
    End Function

    ' The one-off's contract, asked for at its end: the template chosen is filled with the contract,
    ' its customer and card, and attached to the contract; the cancellation takes it off.
    <Fact>
    Public Sub MiseEnService_one_off_contract_document_is_filled_attached_and_taken_off_by_the_cancellation()
        Open()
        Dim dir As String = Modele("LP.doc", "Contrat $[OCTR.ContractID] de $[OCRD.CardName] : $[OINS.internalSN]")
        MESCardLP(pContrat:=1)
        Assert.Equal("Contrat 1 de Client Un : SN9", ChoisirModele(dir, "ContratLP_C001_Cnt1_FE20_"))
        Assert.Equal("ContratLP_C001_Cnt1_FE20_", Val("SELECT substr(FileName, 1, 25) FROM ATC1 WHERE AbsEntry=(SELECT AtcEntry FROM OCTR WHERE ContractID=1)"))
        ' Its cancellation takes the document off: the contract keeps the placeholder of an emptied list.
        TestSession.Annuler()
        Assert.Equal("Annulation de l'opération effectuée avec succés.", Host.Messages.Last)
        Assert.Equal("annulationCS1", Val("SELECT group_concat(FileName) FROM ATC1 WHERE AbsEntry=(SELECT AtcEntry FROM OCTR WHERE ContractID=1)"))
    End Sub

    ' The direct debit authorisation alone, asked for at the end of a long-term rental: filled
    ' with the contract and its customer, attached to the contract and named on the customer.
    <Fact>
    Public Sub MiseEnService_direct_debit_authorisation_is_filled_attached_and_named_on_the_customer()
        Open()
        Dim dir As String = Modele("AP.doc", "Autorisation $[OCRD.CardName] contrat $[OCTR.ContractID]")
        MESCardLLD(pPrelevement:=1)
        Assert.Equal("Autorisation Client Un contrat 1", ChoisirModele(dir, "AutorisPrelev_C001_"))
        Dim fichier As String = Val("SELECT FileName FROM ATC1 WHERE AbsEntry=(SELECT AtcEntry FROM OCTR WHERE ContractID=1)")
        Assert.StartsWith("AutorisPrelev_C001_", fichier)
        Assert.EndsWith(fichier & ".doc", Val("SELECT U_IXVINOR_AuthPrel FROM OCRD WHERE CardCode='C001'"))
    End Sub

    <Fact>
    Public Sub MiseEnService_one_off_rents_an_internal_card_to_the_customer()
        Open()
        MESCardLP(pDeuxCartes:=True)
        Assert.Equal("Mise en service effectuée.", Host.Messages.Last)
        Assert.Equal("C001|C|LP3|20,C001|C|LP3|21", Val("SELECT group_concat(CstmrCode || '|' || U_TypeLoc || '|' || CntrcTmplt || '|' || InsID) FROM OCTR INNER JOIN CTR1 ON CTR1.ContractID=OCTR.ContractID"))
        Assert.Equal(CDate(Today.AddMonths(3).AddDays(-1)), CDate(Val("SELECT EndDate FROM OCTR")))
        Assert.Equal("C001|Client Un|Site A,C001|Client Un|Site A", Val("SELECT group_concat(customer || '|' || custmrName || '|' || instLction) FROM OINS WHERE insID>=20"))
    End Sub

    <Fact>
    Public Sub MiseEnService_one_off_is_cancelled_and_the_card_goes_back_inside()
        Open()
        MESCardLP()
        TestSession.Annuler()
        Assert.Equal("Annulation de l'opération effectuée avec succés.", Host.Messages.Last)
        Assert.Equal("T|Y", Val("SELECT Status || '|' || (SELECT U_Annule FROM [@IXVINOR_DATAANNULATION]) FROM OCTR WHERE ContractID=1"))
        Assert.Equal("C0001|Client|", Val("SELECT customer || '|' || custmrName || '|' || IFNULL(instLction, '') FROM OINS WHERE insID=20"))
    End Sub

    <Fact>
    Public Sub MiseEnService_one_off_of_a_rental_request_is_cancelled_back_to_the_request()
        Open()
        DemandeLoc("Nacelle")
        Dim demande As String = Val("SELECT Status || '|' || StartDate || '|' || EndDate || '|' || IFNULL(TermDate, '') FROM OCTR WHERE ContractID=1")
        MESCardLP("1")
        Assert.Equal("A|20", Val("SELECT Status || '|' || InsID FROM OCTR INNER JOIN CTR1 ON CTR1.ContractID=OCTR.ContractID"))
        TestSession.Annuler()
        Assert.Equal("Annulation de l'opération effectuée avec succés.", Host.Messages.Last)
        ' The request is a draft again with its own dates, its card back inside.
        Assert.Equal(demande, Val("SELECT Status || '|' || StartDate || '|' || EndDate || '|' || IFNULL(TermDate, '') FROM OCTR WHERE ContractID=1"))
        Assert.Equal("C0001", Val("SELECT customer FROM OINS WHERE insID=20"))
    End Sub

    ' The machine's maintenance item and maintenance template CE12 (12 months).
    Private Shared Sub CE12()
        Sql("UPDATE OITM SET U_IXVINOR_ArtMaint='ENT1' WHERE ItemCode='MACH1'")
        Sql("INSERT INTO OCTT (TmpltName, Duration, U_IXVINOR_FQte, U_IXVINOR_FUnite, U_IXVINOR_TypeDoc, U_IXVINOR_Souche) VALUES ('CE12', 12, '1', 'M', 'F', '10')")
    End Sub

    ' Mise en service CE from warranty contract 7 of card 10, with template CE12.
    Private Shared Sub MESWarranty(Optional ByVal pContrat As Integer = 2)
        CE12()
        Sql("INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, SrvcType, StartDate, EndDate) VALUES (7, 'C001', 'Client Un', 'W', '20260101', '20271231')")
        Sql("INSERT INTO CTR1 (ContractID, Line, InsID, ItemCode, InternalSN, ItemGroup) VALUES (7, 0, 10, 'MACH1', 'SN1', 101)")
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_ceMes")
        Dim f As Form = SBOTools.SBOapp.Forms.ActiveForm
        CType(f.Items.Item("cTypeSelec").Specific, ComboBox).Select("G", BoSearchKey.psk_ByValue)
        Host.ClickCell(f, "gSelection", "N° Contrat", 0)
        Host.Type(f, "tClgCode", "1")
        f.Items.Item("bSuivant").Click()
        Host.Type(f, "tNom", "Site A")
        Host.Type(f, "cModeleCon", "CE12")
        Host.Type(f, "tJourGen", "5")
        Host.Type(f, "cOwner", "0")
        f.Items.Item("bSuivant").Click()
        f.Items.Item("bSuivant").Click()
        Quotation(f, "1")
        Terminer(f, pContrat)
    End Sub

    ' The maintenance contract's document, asked for at its end: filled with the new contract and
    ' the warranty's card, attached to the new contract.
    <Fact>
    Public Sub MiseEnService_maintenance_contract_document_is_filled_and_attached_to_the_contract()
        Open()
        Dim dir As String = Modele("CE.doc", "Contrat $[OCTR.ContractID] : $[OINS.internalSN]")
        MESWarranty(1)
        Assert.Equal("Contrat 8 : SN1", ChoisirModele(dir, "ContratEnt_C001_Cnt8_FE10_"))
        Assert.Equal("ContratEnt_C001_Cnt8_FE10_", Val("SELECT substr(FileName, 1, 26) FROM ATC1 WHERE AbsEntry=(SELECT AtcEntry FROM OCTR WHERE ContractID=8)"))
    End Sub

    <Fact>
    Public Sub MiseEnService_maintenance_from_a_warranty_contract()
        Open()
        MESWarranty()
        Assert.Equal("Mise en service effectuée.", Host.Messages.Last)
        ' A maintenance contract of the warranty's card, the warranty kept; its quotation bills the maintenance only.
        Assert.Equal("R|CE12|C001|10", Val("SELECT SrvcType || '|' || CntrcTmplt || '|' || CstmrCode || '|' || InsID FROM OCTR INNER JOIN CTR1 ON CTR1.ContractID=OCTR.ContractID WHERE OCTR.ContractID=8"))
        Assert.Equal("A|10|S|101", Val("SELECT Status || '|' || InsID || '|' || CntrcType || '|' || ItemGroup FROM OCTR INNER JOIN CTR1 ON CTR1.ContractID=OCTR.ContractID WHERE OCTR.ContractID=7"))
        Assert.Equal("20", Val("SELECT DocTotal FROM OQUT WHERE U_IXVINOR_ContractID=8"))
    End Sub

    ' The maintenance contract's model quotation goes in the maintenance series of the parameters.
    <Fact>
    Public Sub MiseEnService_maintenance_puts_its_model_quotation_in_the_maintenance_series()
        Open()
        Sql("INSERT INTO NNM1 (Series, ObjectCode, SeriesName) VALUES (41, '23', 'DL'), (42, '23', 'DE')")
        Sql("UPDATE [@IXVINOR_LOCAONE_PARAMS] SET U_Souche='41', U_SoucheE='42' WHERE Code='1'")
        MESWarranty()
        Assert.Equal("42", Val("SELECT Series FROM OQUT WHERE U_IXVINOR_ContractID=8"))
    End Sub

    <Fact>
    Public Sub MiseEnService_maintenance_from_a_warranty_contract_is_cancelled()
        Open()
        MESWarranty()
        TestSession.Annuler()
        Assert.Equal("Annulation de l'opération effectuée avec succés.", Host.Messages.Last)
        ' The maintenance contract ended and its quotation closed; the warranty as it was.
        Assert.Equal("T|C|A|10", Val("SELECT (SELECT Status FROM OCTR WHERE ContractID=8) || '|' || (SELECT DocStatus FROM OQUT) || '|' || Status || '|' || InsID FROM OCTR INNER JOIN CTR1 ON CTR1.ContractID=OCTR.ContractID WHERE OCTR.ContractID=7"))
        Assert.Equal("YY", Val("SELECT (SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTCS]) || (SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTFE])"))
    End Sub

    <Fact>
    Public Sub MiseEnService_maintenance_from_an_equipment_card_is_cancelled()
        Open()
        CE12()
        MESCardLLD("IXVINOR_LocaOne_ceMes", "CE12")
        TestSession.Annuler()
        Assert.Equal("Annulation de l'opération effectuée avec succés.", Host.Messages.Last)
        Assert.Equal("R|T|C|40Y", Val("SELECT SrvcType || '|' || Status || '|' || (SELECT DocStatus FROM OQUT) || '|' || (SELECT U_Type || U_Annule FROM [@IXVINOR_DATAANNULATION]) FROM OCTR WHERE ContractID=1"))
        Assert.Equal("|", Val("SELECT IFNULL(instLction, '') || '|' || IFNULL(U_IXVINOR_HistoChantier, '') FROM OINS WHERE insID=20"))
    End Sub

    <Fact>
    Public Sub MiseEnService_refuses_a_delivery_note_already_in_an_active_contract()
        Open()
        Sql("INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, Status, SrvcType, Descriptio) VALUES (5, 'C001', 'Client Un', 'A', 'R', 'Ancien')")
        Sql("INSERT INTO CTR1 (ContractID, Line, InsID, ItemCode, InternalSN) VALUES (5, 0, 10, 'MACH1', 'SN1')")
        Dim f As Form = StartMES()
        Assert.StartsWith("Ce BL contient une ou plusieurs FE déjà associées à un contrat actif", Host.Messages.Last)
        Assert.Contains("MACH1 - SN1 : Contrat 5, Client C001 Client Un (Ancien)", Host.Messages.Last)
        Assert.False(f.Items.Item("bSuivant").Enabled)
    End Sub

    ' Delivery note 1002, whose machine is in an active contract, chosen after delivery note 1001.
    <Fact>
    Public Sub MiseEnService_refuses_a_delivery_note_already_in_an_active_contract_chosen_after_a_valid_one()
        Open()
        Sql("INSERT INTO ODLN (DocEntry, DocNum, CardCode, CardName, CANCELED, BPChCode) VALUES (2, 1002, 'C001', 'Client Un', 'N', 'C001')")
        Sql("INSERT INTO OSRI (SysSerial, ItemCode, IntrSerial) VALUES (2, 'MACH1', 'SN2')")
        Sql("INSERT INTO SRI1 (ItemCode, SysSerial, BaseType, BaseEntry) VALUES ('MACH1', 2, 15, 2)")
        Sql("INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, Status, SrvcType, Descriptio) VALUES (5, 'C001', 'Client Un', 'A', 'R', 'Ancien')")
        Sql("INSERT INTO CTR1 (ContractID, Line, ItemCode, InternalSN) VALUES (5, 0, 'MACH1', 'SN2')")
        Dim f As Form = StartMES()
        Assert.True(f.Items.Item("bSuivant").Enabled)
        Host.ClickCell(f, "gSelection", "N° BL", 1)
        Assert.Contains("MACH1 - SN2 : Contrat 5", Host.Messages.Last)
        Assert.False(f.Items.Item("bSuivant").Enabled)
    End Sub

    <Fact>
    Public Sub MiseEnService_is_refused_without_the_delink_group()
        Open()
        Sql("UPDATE [@IXVINOR_LOCAONE_PARAMS] SET U_GrpDelnk=0 WHERE Code='1'")
        Dim n As Integer = SBOTools.SBOapp.Forms.Count
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_AssMES")
        Assert.Equal(n, SBOTools.SBOapp.Forms.Count)
        Assert.Contains("Groupe utilisé pour delink", Host.Messages.Last)
    End Sub

    <Fact>
    Public Sub MiseEnService_does_not_end_without_the_salesperson_of_the_quotation()
        Open()
        ' A customer without a salesperson of its own: none is proposed.
        Sql("UPDATE OCRD SET SlpCode=-1 WHERE CardCode='C001'")
        Dim f As Form = StartMES()
        FillMES(f, "")
        Host.QueueAnswer(1)
        f.Items.Item("bSuivant").Click()
        Assert.Equal("Veuillez renseigner le commercial à indiquer sur le devis modèle", Host.Messages.Last)
        Assert.Equal("0", Val("SELECT COUNT(*) FROM OCTR"))
    End Sub

    <Fact>
    Public Sub MiseEnService_does_not_end_with_a_generation_day_of_0()
        Open()
        Dim f As Form = StartMES()
        FillMES(f, "1")
        Host.Type(f, "tJourGen", "0")
        Host.QueueAnswer(1)
        f.Items.Item("bSuivant").Click()
        Assert.Equal("Veuillez renseigner une information correcte dans le champ Jour de génération", Host.Messages.Last)
        Assert.Equal("0", Val("SELECT COUNT(*) FROM OCTR"))
    End Sub

    ' Contract 1 of the Mise en service renewed on card 20 (second row after the placeholder
    ' card), or else on delivery note 1002 of that card; the new contract takes the old one's
    ' template, site, frequency and series, and starts after its end. With pMarche, card 20 is
    ' at Site A with that market, and the unchanged market is confirmed.
    Private Shared Sub Renouveler(Optional ByVal pParBL As Boolean = False, Optional ByVal pMarche As String = "")
        Dim f As Form = StartMES()
        FillMES(f, "1")
        Terminer(f)
        Sql("INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN) VALUES (20, 'C001', 'Client Un', 'MACH1', 'Machine un', 'SN9')")
        If pMarche <> "" Then
            Sql("UPDATE OINS SET instLction='Site A', U_IXVINOR_HistoChantier='Site A' || char(13), U_Marche='" & pMarche & "' WHERE insID=20")
            Host.QueueAnswer(1)
        End If
        If pParBL Then
            Sql("INSERT INTO ODLN (DocEntry, DocNum, CardCode, CardName, CANCELED, BPChCode) VALUES (2, 1002, 'C001', 'Client Un', 'N', 'C001')")
            Sql("INSERT INTO DLN1 (DocEntry, LineNum, ItemCode, Quantity) VALUES (2, 0, 'MACH1', 1)")
            Sql("INSERT INTO OSRI (SysSerial, ItemCode, IntrSerial) VALUES (2, 'MACH1', 'SN9')")
            Sql("INSERT INTO SRI1 (ItemCode, SysSerial, BaseType, BaseEntry) VALUES ('MACH1', 2, 15, 2)")
        End If
        f = StartRenewal("IXVINOR_LocaOne_AssRen", If(pParBL, "L", "E"), If(pParBL, "N° BL", "N° de série"), If(pParBL, 0, 1))
        f.Items.Item("bSuivant").Click()
        Quotation(f, "1")
        Terminer(f)
    End Sub

    <Fact>
    Public Sub Renouvellement_makes_the_new_contract_and_marks_the_old_one_renewed()
        Open()
        Renouveler()
        Assert.Equal("Renouvellement effectuée.", Host.Messages.Last)
        Assert.Equal("A|LLD36|20|SN9", Val("SELECT Status || '|' || CntrcTmplt || '|' || InsID || '|' || InternalSN FROM OCTR INNER JOIN CTR1 ON CTR1.ContractID=OCTR.ContractID WHERE OCTR.ContractID=2"))
        Assert.Equal(CDate(Today.AddMonths(36)), CDate(Val("SELECT StartDate FROM OCTR WHERE ContractID=2")))
        Assert.Equal("2|-", Val("SELECT U_IXVINOR_CTRREN || '|' || U_IXVINOR_SUIVIREN FROM OCTR WHERE ContractID=1"))
        Assert.Equal("2|1|M|5|10", Val("SELECT U_NumDevis || '|' || U_FrequQte || '|' || U_FrequUnite || '|' || U_JourGen || '|' || U_Souche FROM [@IXVINOR_CONTRATSERVICE] WHERE Code='2'"))
        Assert.Equal("120", Val("SELECT DocTotal FROM OQUT WHERE U_IXVINOR_ContractID=2"))
        Assert.Equal("11|1", Val("SELECT U_Nature || '|' || U_Libelle1 FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=2"))
    End Sub

    ' The renewed card keeps its market, the same as the renewal's, and its site once in its history.
    <Fact>
    Public Sub Renouvellement_keeps_the_card_s_market_and_does_not_repeat_its_site_in_the_history()
        Open()
        Sql("INSERT INTO [@MARCHE] (Code, Name) VALUES ('M1', 'Public')")
        Sql("UPDATE ODLN SET U_Marche='M1' WHERE DocEntry=1")
        Renouveler(pMarche:="M1")
        Assert.Equal("Renouvellement effectuée.", Host.Messages.Last)
        Assert.Equal("M1|Site A" & vbCr, Val("SELECT U_Marche || '|' || U_IXVINOR_HistoChantier FROM OINS WHERE insID=20"))
    End Sub

    <Fact>
    Public Sub Renouvellement_keeps_the_chosen_customer_when_its_list_is_closed_without_a_choice()
        Open()
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_AssRen")
        Dim f As Form = SBOTools.SBOapp.Forms.ActiveForm
        Host.ChooseFromList(f, "tCardCode", "C001")
        Host.ChooseFromList(f, "tCardCode", Nothing)
        Assert.Equal("C001", f.DataSources.UserDataSources.Item("Client").Value)
        Assert.True(f.Items.Item("bCreerCh").Enabled)
    End Sub

    <Fact>
    Public Sub Renouvellement_is_cancelled_and_the_old_contract_is_no_longer_renewed()
        Open()
        Renouveler()
        TestSession.Annuler()
        Assert.Equal("T|A||", Val("SELECT (SELECT Status FROM OCTR WHERE ContractID=2) || '|' || Status || '|' || IFNULL(U_IXVINOR_CTRREN, '') || '|' || IFNULL(U_IXVINOR_SUIVIREN, '') FROM OCTR WHERE ContractID=1"))
        Assert.Equal("C", Val("SELECT DocStatus FROM OQUT WHERE U_IXVINOR_ContractID=2"))
        Assert.Equal("Y|Y|Y", Val("SELECT (SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=2) || '|' || (SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_insID=20) || '|' || U_Annule FROM [@IXVINOR_DATAANNULATION] WHERE U_Type='240'"))
    End Sub

    <Fact>
    Public Sub Renouvellement_from_a_delivery_note_is_cancelled_and_the_note_is_free_again()
        Open()
        Renouveler(True)
        TestSession.Annuler()
        Assert.Equal("T|A||", Val("SELECT (SELECT Status FROM OCTR WHERE ContractID=2) || '|' || Status || '|' || IFNULL(U_IXVINOR_CTRREN, '') || '|' || IFNULL(U_IXVINOR_SUIVIREN, '') FROM OCTR WHERE ContractID=1"))
        Assert.Equal("O|N", Val("SELECT (SELECT U_IXVINOR_MES FROM ODLN WHERE DocEntry=1) || '|' || U_IXVINOR_MES FROM ODLN WHERE DocEntry=2"))
        Assert.Equal("Y|Y", Val("SELECT (SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_insID=20) || '|' || U_Annule FROM [@IXVINOR_DATAANNULATION] WHERE U_Type='230'"))
    End Sub

    ' The renewal wizard of pMenu, activity 1, contract 1 chosen, then the renewing element (type
    ' pType) in row pRow of the selection, shown by its column pCol.
    Private Shared Function StartRenewal(ByVal pMenu As String, ByVal pType As String, ByVal pCol As String, ByVal pRow As Integer) As Form
        SBOTools.SBOapp.ActivateMenuItem(pMenu)
        Dim f As Form = SBOTools.SBOapp.Forms.ActiveForm
        Host.Type(f, "tClgCode", "1")
        Host.ClickCell(f, "gSelCTR", "Contrat", 0)
        f.Items.Item("bSuivant").Click()
        Host.Type(f, "cTypeSelec", pType)
        Host.ClickCell(f, "gSelection", pCol, pRow)
        f.Items.Item("bSuivant").Click()
        Return f
    End Function

    ' Card 10 of contract 1 is committed for 48 months of 84; card 20 replaces it in a renewal
    ' of committed equipment, or else contract 5 of card 20 (from next month) is the renewal.
    Private Shared Sub RenouvelerDeal(Optional ByVal pParContrat As Boolean = False)
        Dim f As Form = StartMES()
        FillMES(f, "1")
        Terminer(f)
        ' Card 10 of contract 1 is committed for 48 months of 84; card 20 replaces it.
        Sql("INSERT INTO [@IXVINOR_DEALFE] (Code, Name, U_DureeInitiale, U_DureeTotale) VALUES ('D48', 'Deal 48', 48, 84)")
        Sql("UPDATE OINS SET U_IXVINOR_DEAL='D48' WHERE insID=10")
        Sql("INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN) VALUES (20, 'C001', 'Client Un', 'MACH1', 'Machine un', 'SN9')")
        If pParContrat Then
            Sql("INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, CntrcTmplt, U_TypeLoc, StartDate, EndDate, Descriptio) VALUES (5, 'C001', 'Client Un', 'LLD36', 'L', '" & Today.AddMonths(1).ToString("yyyyMMdd") & "', '" & Today.AddYears(1).ToString("yyyyMMdd") & "', 'Autre')")
            Sql("INSERT INTO CTR1 (ContractID, Line, InsID, ItemCode, InternalSN) VALUES (5, 0, 20, 'MACH1', 'SN9')")
            Sql("INSERT INTO [@IXVINOR_CONTRATSERVICE] (Code, Name, U_NumDevis, U_FrequQte, U_FrequUnite, U_TypeDoc, U_JourGen, U_Souche) SELECT '5', '5', U_NumDevis, U_FrequQte, U_FrequUnite, U_TypeDoc, U_JourGen, U_Souche FROM [@IXVINOR_CONTRATSERVICE] WHERE Code='1'")
        End If
        f = StartRenewal("IXVINOR_LocaOne_AssRenDEAL", If(pParContrat, "C", "E"), If(pParContrat, "N° Contrat", "N° de série"), If(pParContrat, 0, 1))
        ' Pane 3: the old card that the new one replaces, chosen in the row's combo.
        CType(f.Items.Item("gSelFE").Specific, Grid).DataTable.SetValue("Ancien équipement", 0, "10")
        f.Items.Item("bSuivant").Click()
        Assert.Equal("84", f.DataSources.UserDataSources.Item("Duree").Value)
        f.Items.Item("bSuivant").Click()
        Quotation(f, "1")
        Terminer(f)
    End Sub

    <Fact>
    Public Sub Renouvellement_of_committed_equipment_closes_the_old_commitment()
        Open()
        RenouvelerDeal()
        Assert.Equal("Renouvellement effectuée.", Host.Messages.Last)
        Assert.Equal("T|A|20", Val("SELECT (SELECT Status FROM OCTR WHERE ContractID=1) || '|' || (SELECT Status FROM OCTR WHERE ContractID=2) || '|' || (SELECT InsID FROM CTR1 WHERE ContractID=2)"))
        Assert.Equal(CDate(Today.AddMonths(36 + 84).AddDays(-1)), CDate(Val("SELECT EndDate FROM OCTR WHERE ContractID=2")))
        Assert.Equal("|2|20", Val("SELECT IFNULL(U_IXVINOR_DEAL, '') || '|' || U_IXVINOR_RemplPar || '|' || repByIns FROM OINS WHERE insID=10"))
        Assert.Equal("D48", Val("SELECT U_IXVINOR_DEAL FROM OINS WHERE insID=20"))
        Assert.Equal("5", Val("SELECT U_Nature FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_insID=10 AND U_Libelle3='Renouvellement DEAL D48'"))
    End Sub

    <Fact>
    Public Sub Renouvellement_of_committed_equipment_is_cancelled_and_the_old_commitment_is_back()
        Open()
        RenouvelerDeal()
        TestSession.Annuler()
        ' Contract 1 active again until its end, with a new open copy of its closed model quotation
        ' (its payment method and terms kept).
        Assert.Equal("A|" & Today.AddMonths(36).AddDays(-1).ToString("yyyy-MM-dd") & "|T", Val("SELECT Status || '|' || EndDate || '|' || (SELECT Status FROM OCTR WHERE ContractID=2) FROM OCTR WHERE ContractID=1"))
        Assert.Equal("O|VIR|1", Val("SELECT DocStatus || '|' || PeyMethod || '|' || GroupNum FROM OQUT WHERE DocNum=(SELECT U_NumDevis FROM [@IXVINOR_CONTRATSERVICE] WHERE Code='1')"))
        Assert.Equal("D48|", Val("SELECT U_IXVINOR_DEAL || '|' || IFNULL(U_IXVINOR_RemplPar, '') FROM OINS WHERE insID=10"))
        Assert.Equal("Y|Y", Val("SELECT (SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_insID=10 AND U_Nature=5) || '|' || U_Annule FROM [@IXVINOR_DATAANNULATION] WHERE U_Type='240'"))
    End Sub

    <Fact>
    Public Sub Renouvellement_of_committed_equipment_from_a_contract_is_cancelled_and_that_contract_is_back()
        Open()
        RenouvelerDeal(True)
        TestSession.Annuler()
        Assert.Equal("A||A|" & Today.AddYears(1).ToString("yyyy-MM-dd") & "|Autre|20", Val("SELECT Status || '|' || IFNULL(U_IXVINOR_CTRREN, '') || '|' || (SELECT Status || '|' || EndDate || '|' || Descriptio FROM OCTR WHERE ContractID=5) || '|' || (SELECT GROUP_CONCAT(InsID) FROM CTR1 WHERE ContractID=5) FROM OCTR WHERE ContractID=1"))
        Assert.Equal("Y|Y|Y", Val("SELECT (SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=5) || '|' || (SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_insID=20) || '|' || U_Annule FROM [@IXVINOR_DATAANNULATION] WHERE U_Type='245'"))
    End Sub

    ' Demande de location from its menu: customer, site, short-term template (end date from its
    ' 3 months), material asked for (unless left out), remarks; then Terminer, confirmed, no document.
    Private Shared Function DemandeLoc(ByVal pTypeMat As String) As Form
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_AssDLP")
        Dim f As Form = SBOTools.SBOapp.Forms.ActiveForm
        Host.ChooseFromList(f, "tCardCode", "C001")
        Host.Type(f, "tNom", "Site A")
        Host.Type(f, "cModeleCon", "LP3")
        If pTypeMat <> "" Then Host.Type(f, "tTypeMat", pTypeMat)
        Host.Type(f, "tRemarques", "Urgent")
        Host.QueueAnswer(1)
        Host.QueueAnswer(2)
        f.Items.Item("bSuivant").Click()
        Return f
    End Function

    ' Request 1 chosen again from the menu, the field pChamp changed, then updated, confirmed, no document.
    Private Shared Sub ModifieDemande(ByVal pChamp As String, ByVal pValeur As String)
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_AssDLP")
        Dim f As Form = SBOTools.SBOapp.Forms.ActiveForm
        Host.ChooseFromList(f, "tDemandNum", "1")
        Assert.Equal("Mettre à jour", CType(f.Items.Item("bSuivant").Specific, Button).Caption)
        Host.Type(f, pChamp, pValeur)
        Host.QueueAnswer(1)
        Host.QueueAnswer(2)
        f.Items.Item("bSuivant").Click()
    End Sub

    <Fact>
    Public Sub DemandeLocation_adds_updates_then_deletes_a_draft_request()
        Open()
        DemandeLoc("Nacelle")
        Assert.Equal("Demande de location enregistrée", Host.Messages.Last)
        Assert.Equal("D|C|C001|Client Un|LP3|Chantier : Site A|Nacelle|Urgent", Val("SELECT Status || '|' || U_TypeLoc || '|' || CstmrCode || '|' || CstmrName || '|' || CntrcTmplt || '|' || Remarks2 || '|' || U_IXVINOR_DMDMAT || '|' || U_IXVINOR_DMDREM FROM OCTR WHERE ContractID=1"))
        Assert.Equal(CDate(Today.AddMonths(3).AddDays(-1)), CDate(Val("SELECT EndDate FROM OCTR WHERE ContractID=1")))
        ' The request keeps one empty line of the delink group.
        Assert.Equal("1|100|", Val("SELECT COUNT(*) || '|' || MAX(ItemGroup) || '|' || IFNULL(MAX(ItemCode), '') FROM CTR1 WHERE ContractID=1"))

        ' Chosen again, its remarks changed.
        ModifieDemande("tRemarques", "Très urgent")
        Assert.Equal("D|Très urgent", Val("SELECT Status || '|' || U_IXVINOR_DMDREM FROM OCTR WHERE ContractID=1"))

        ' Chosen again and deleted: the request is locked, ended at its end date.
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_AssDLP")
        Dim f As Form = SBOTools.SBOapp.Forms.ActiveForm
        Host.ChooseFromList(f, "tDemandNum", "1")
        Host.QueueAnswer(1)
        f.Items.Item("bDelete").Click()
        Assert.Equal("F", Val("SELECT Status FROM OCTR WHERE ContractID=1"))
        Assert.Equal(Val("SELECT EndDate FROM OCTR WHERE ContractID=1"), Val("SELECT TermDate FROM OCTR WHERE ContractID=1"))
        Assert.Equal("3", Val("SELECT COUNT(*) FROM [@IXVINOR_DATAANNULATION]"))
    End Sub

    <Fact>
    Public Sub DemandeLocation_is_cancelled_and_the_request_is_closed()
        Open()
        DemandeLoc("Nacelle")
        TestSession.Annuler()
        Assert.Equal("T|Demande de location ponctuelle annulée", Val("SELECT Status || '|' || Remarks2 FROM OCTR WHERE ContractID=1"))
        Assert.Equal(Today, CDate(Val("SELECT TermDate FROM OCTR WHERE ContractID=1")))
        Assert.Equal("Y", Val("SELECT U_Annule FROM [@IXVINOR_DATAANNULATION]"))
    End Sub

    <Fact>
    Public Sub DemandeLocation_change_is_cancelled_and_the_request_gets_its_end_date_back()
        Open()
        DemandeLoc("Nacelle")
        ModifieDemande("tDateFIN", Today.AddMonths(6).ToString("ddMMyyyy"))
        Assert.Equal(Today.AddMonths(6), CDate(Val("SELECT EndDate FROM OCTR WHERE ContractID=1")))
        TestSession.Annuler()
        Dim fin As String = Today.AddMonths(3).AddDays(-1).ToString("yyyy-MM-dd")
        Assert.Equal(fin & "|" & fin & "|" & fin & "|C001|N,Y", Val("SELECT EndDate || '|' || U_IXVINOR_FININIT || '|' || U_IXVINOR_FINCTR || '|' || CstmrCode || '|' || (SELECT GROUP_CONCAT(U_Annule) FROM [@IXVINOR_DATAANNULATION]) FROM OCTR WHERE ContractID=1"))
    End Sub

    <Fact>
    Public Sub DemandeLocation_is_not_saved_without_the_material_asked_for()
        Open()
        DemandeLoc("")
        Assert.Equal("Veuillez renseigner une information correcte dans le champ Type de matériel demandé", Host.Messages.Last)
        Assert.Equal("0", Val("SELECT COUNT(*) FROM OCTR"))
    End Sub

    ' Two long-term rental contracts of C001: 1 with card 10 (SN1, asked back), 2 with cards 11
    ' and 12; then the reintegration wizard from its menu on activity 1, by contract or by card,
    ' the row pRow chosen, branch A1, the operation confirmed, no document.
    Private Shared Function Reintegration(ByVal pType As String, ByVal pColonne As String, ByVal pRow As Integer) As Form
        Sql("UPDATE OINS SET U_IXVINOR_DmdRestitu='Y' WHERE insID=10")
        Sql("INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN) VALUES (11, 'C001', 'Client Un', 'MACH1', 'Machine un', 'SN2')")
        Sql("INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN) VALUES (12, 'C001', 'Client Un', 'MACH1', 'Machine un', 'SN3')")
        For Each c As String In New String() {"1, 0, 10, 'SN1'", "2, 0, 11, 'SN2'", "2, 1, 12, 'SN3'"}
            Sql("INSERT INTO CTR1 (ContractID, Line, InsID, InternalSN) VALUES (" & c & ")")
        Next
        Sql("UPDATE CTR1 SET ItemCode='MACH1'")
        Sql("INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, SrvcType, U_TypeLoc, StartDate, EndDate) VALUES (1, 'C001', 'Client Un', 'R', 'L', '20260101', '20281231')")
        Sql("INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, SrvcType, U_TypeLoc, StartDate, EndDate) VALUES (2, 'C001', 'Client Un', 'R', 'L', '20260101', '20281231')")
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_AssReint")
        Dim f As Form = SBOTools.SBOapp.Forms.ActiveForm
        Host.Type(f, "tClgCode", "1")
        Host.Type(f, "cTypeObjet", pType)
        Host.ClickCell(f, "gSelection", pColonne, pRow)
        Host.Type(f, "cAgenceInt", "A1")
        Host.QueueAnswer(1)
        Host.QueueAnswer(2)
        f.Items.Item("bSuivant").Click()
        Assert.Equal("Réintégration effectuée.", Host.Messages.Last)
        Return f
    End Function

    <Fact>
    Public Sub Reintegration_of_a_contract_brings_its_cards_back_and_ends_it()
        Open()
        Reintegration("CS", "Contrat", 0)
        Assert.Equal("C0001|A1|N", Val("SELECT customer || '|' || U_IXVINOR_AgenceInt || '|' || U_IXVINOR_DmdRestitu FROM OINS WHERE insID=10"))
        Assert.Equal("T|A", Val("SELECT (SELECT Status FROM OCTR WHERE ContractID=1) || '|' || (SELECT Status FROM OCTR WHERE ContractID=2)"))
        Assert.Equal("7|7", Val("SELECT (SELECT U_Nature FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_insID=10) || '|' || (SELECT U_Nature FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=1)"))
    End Sub

    <Fact>
    Public Sub Reintegration_of_a_card_rebuilds_its_contract_with_the_others()
        Open()
        ' Card 11, the second of the list.
        Reintegration("FE", "FE", 1)
        Assert.Equal("C0001|A1", Val("SELECT customer || '|' || U_IXVINOR_AgenceInt FROM OINS WHERE insID=11"))
        Assert.Equal("A|C001", Val("SELECT (SELECT Status FROM OCTR WHERE ContractID=1) || '|' || (SELECT customer FROM OINS WHERE insID=10)"))
        Assert.Equal("A|12", Val("SELECT (SELECT Status FROM OCTR WHERE ContractID=2) || '|' || (SELECT GROUP_CONCAT(InsID) FROM CTR1 WHERE ContractID=2)"))
    End Sub

    <Fact>
    Public Sub Reintegration_of_a_contract_is_cancelled_and_its_cards_go_back_to_it()
        Open()
        Reintegration("CS", "Contrat", 0)
        TestSession.Annuler()
        Assert.Equal("C001|", Val("SELECT customer || '|' || IFNULL(U_IXVINOR_AgenceInt, '') FROM OINS WHERE insID=10"))
        Assert.Equal("A|10", Val("SELECT Status || '|' || (SELECT GROUP_CONCAT(InsID) FROM CTR1 WHERE ContractID=1) FROM OCTR WHERE ContractID=1"))
        Assert.Equal("Y|Y|Y", Val("SELECT (SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_insID=10) || '|' || (SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=1) || '|' || U_Annule FROM [@IXVINOR_DATAANNULATION]"))
    End Sub

    <Fact>
    Public Sub Reintegration_of_a_card_is_cancelled_and_it_goes_back_to_its_contract()
        Open()
        Reintegration("FE", "FE", 1)
        TestSession.Annuler()
        Assert.Equal("C001|", Val("SELECT customer || '|' || IFNULL(U_IXVINOR_AgenceInt, '') FROM OINS WHERE insID=11"))
        Assert.Equal("A|2", Val("SELECT Status || '|' || (SELECT COUNT(*) FROM CTR1 WHERE ContractID=2 AND InsID IN (11, 12)) FROM OCTR WHERE ContractID=2"))
        Assert.Equal("Y|Y", Val("SELECT (SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_insID=11) || '|' || U_Annule FROM [@IXVINOR_DATAANNULATION]"))
    End Sub

End Class
