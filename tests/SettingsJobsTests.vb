Imports Xunit
Imports LorriNo
Imports SAPbouiCOM
Imports LocaOne

' The settings jobs of LocaOne run from their menus: parameters, sites, series, depot transfer,
' price update, saved queries, and the add-on's hooks on the host's forms.
<Collection("CompanyDb")>
Public Class SettingsJobsTests

    ''' <summary>
    ''' Runs each statement in argument order on the one shared company-database connection. Later
    ''' statements can therefore rely on rows that earlier ones inserted, as the UPDATEs after
    ''' INSERTs do in the fixtures below. No result is read.
    ''' </summary>
    Private Shared Sub Sql(ByVal ParamArray statements() As String)
        For Each s As String In statements
            SAPbobsCOM.CompanyDb.Execute(SAPbobsCOM.CompanyDb.Connection, s)
        Next
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row as text, or Nothing when the query finds no row. A
    ''' missing row then fails the string comparison instead of throwing. Callers join several
    ''' columns with || and several rows with group_concat so that one assertion checks them all.
    ''' </summary>
    Private Shared Function Value(ByVal tsql As String) As String
        Dim t As System.Data.DataTable = SAPbobsCOM.CompanyDb.Query(SAPbobsCOM.CompanyDb.Connection, tsql)
        If t.Rows.Count = 0 Then Return Nothing
        Return t.Rows(0)(0).ToString()
    End Function

    <Fact>
    Public Sub Parametres_fills_its_combos_saves_row_1_and_shows_it_again()
        TestSession.Open()
        Sql("INSERT INTO NNM1 (Series, ObjectCode, SeriesName) VALUES (71,'23','DM'), (72,'15','LIV')",
            "INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('CINT','Interne','C'), ('F1','Fournisseur','S')",
            "INSERT INTO OCRG (GroupCode, GroupName, GroupType) VALUES (105,'Financeurs','C')",
            "INSERT INTO OITB (ItmsGrpCod, ItmsGrpNam) VALUES (110,'Délié')",
            "INSERT INTO OPYM (PayMethCod, Descript) VALUES ('PRLV','Prélèvement')",
            "INSERT INTO OCTG (GroupNum, PymntGroup) VALUES (3,'30 jours')")
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_Params")
        Dim f As Form = SBOTools.SBOapp.Forms.ActiveForm
        Assert.Equal("IXVINOR_LocaOne_Params", f.TypeEx)
        Dim clients As ComboBox = f.Items.Item("ClientInt").Specific
        ' OCRD now holds three cards: C0001 from TestSession.Open, CINT, and the supplier F1 of
        ' type 'S'. The combo must offer exactly two of them.
        Assert.Equal(2, clients.ValidValues.Count)
        Host.Type(f, "cSouche", "71")
        Host.Type(f, "cSoucheP", "72")
        Host.Type(f, "ClientInt", "CINT")
        Host.Type(f, "cGrpFin", "105")
        Host.Type(f, "cGrpDLink", "110")
        Host.Type(f, "cModPay", "PRLV")
        Host.Type(f, "cCdtPay", "3")
        Host.Type(f, "tDossCont", "/modeles/contrats")
        ' Item "1" saves the form. The next assertion reads the stored row back.
        f.Items.Item("1").Click()
        ' The fields are joined in the order they were typed, so one mismatched field shows its
        ' position in the pipe-separated string.
        Assert.Equal("71|72|CINT|105|110|PRLV|3|/modeles/contrats",
                     Value("SELECT U_Souche || '|' || U_SoucheP || '|' || U_ClientInt || '|' || U_GrpFin || '|' || U_GrpDelnk || '|' || U_DfModPay || '|' || U_DfCdtPay || '|' || U_DossCont FROM [@IXVINOR_LOCAONE_PARAMS] WHERE Code='1'"))
        ' The menu is opened a second time, so the new form has to load row 1 rather than keep the
        ' typed values.
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_Params")
        Dim g As Form = SBOTools.SBOapp.Forms.ActiveForm
        Assert.Equal("CINT", CType(g.Items.Item("ClientInt").Specific, ComboBox).Value)
        Assert.Equal("110", CType(g.Items.Item("cGrpDLink").Specific, ComboBox).Value)
    End Sub

    <Fact>
    Public Sub Souches_moves_every_contract_extension_row_of_the_old_series_to_the_new_one()
        TestSession.Open()
        Sql("INSERT INTO NNM1 (Series, ObjectCode, SeriesName) VALUES (71,'23','DM'), (73,'23','DM2'), (75,'23','DM3')",
            "INSERT INTO [@IXVINOR_CONTRATSERVICE] (Code, Name, U_Souche) VALUES ('1','1','71'), ('2','2','75'), ('3','3','71')")
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_RenumSouches")
        Dim f As Form = SBOTools.SBOapp.Forms.ActiveForm
        ' The form starts with 71 as the old series without anything being typed.
        Assert.Equal("71", CType(f.Items.Item("cSoucheIni").Specific, ComboBox).Value)
        Host.Type(f, "cSoucheFin", "73")
        f.Items.Item("bOK").Click()
        ' The inner ORDER BY fixes the row order that group_concat sees, so the result string is
        ' compared in code order.
        Assert.Equal("1:73 2:75 3:73", Value("SELECT group_concat(Code || ':' || U_Souche, ' ') FROM (SELECT * FROM [@IXVINOR_CONTRATSERVICE] ORDER BY Code)"))
    End Sub

    ' Cards 501, on the active contract 40, and 503 of agency A1 are moved to agency A2 through the
    ' wizard, chosen by their row headers (Ctrl for the second); card 502 is at A2.
    Private Shared Sub TransfertDepot()
        ' Contract 40 has a CTR1 line for card 501 only. Among the transferred cards, only 501
        ' should therefore produce a contract-side event.
        Sql("INSERT INTO [@IXVINOR_AGENCESINT] (Code, Name) VALUES ('A1','Nord'), ('A2','Sud')",
            "INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN, U_IXVINOR_AgenceInt) VALUES (501,'C0001','Client Un','GRUE','Grue','SN-501','A1'), (502,'C0001','Client Un','GRUE','Grue','SN-502','A2'), (503,'C0001','Client Un','GRUE','Grue','SN-503','A1')",
            "INSERT INTO OCTR (ContractID, CstmrCode, SrvcType, Status, StartDate, EndDate) VALUES (40,'C0001','R','A','2026-01-01','2026-12-31')",
            "INSERT INTO CTR1 (ContractID, Line, InsID, ItemCode, InternalSN) VALUES (40,0,501,'GRUE','SN-501')")
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_deTrf")
        Dim f As Form = SBOTools.SBOapp.Forms.ActiveForm
        Assert.Equal("IXVINOR_FAssTRFDep", f.TypeEx)
        Host.Type(f, "cAgenceAct", "A1")
        f.Items.Item("bfiltrer").Click()
        Dim g As Grid = f.Items.Item("gSelection").Specific
        ' Filtering on A1 keeps cards 501 and 503. Card 502 is at A2, so the grid holds two rows.
        Assert.Equal(2, g.Rows.Count)
        Host.ClickCell(f, "gSelection", "RowsHeader", 0)
        ' The Ctrl modifier adds row 1 to the selection rather than replacing row 0, so both A1
        ' cards are transferred.
        Host.ClickCell(f, "gSelection", "RowsHeader", 1, BoModifiersEnum.mt_CTRL)
        Host.Type(f, "cAgenceNew", "A2")
        ' Three answers are queued before bSuivant is clicked, in the order the dialogs raised by
        ' the transfer consume them.
        Host.QueueAnswer(1) : Host.QueueAnswer(2) : Host.QueueAnswer(1)
        f.Items.Item("bSuivant").Click()
    End Sub

    <Fact>
    Public Sub TransfertDepot_moves_the_cards_of_the_agency_and_writes_their_events()
        TestSession.Open()
        TransfertDepot()
        Assert.Equal("A2 A2", Value("SELECT group_concat(U_IXVINOR_AgenceInt, ' ') FROM OINS WHERE insID IN (501, 503)"))
        ' Card 501 is on contract 40, so its event carries that contract ID with the old agency A1
        ' and the new agency A2.
        Assert.Equal("14 A1 A2 Matériel en parc 40", Value("SELECT U_Nature || ' ' || U_Libelle1 || ' ' || U_Libelle2 || ' ' || U_Libelle3 || ' ' || U_ContractID FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_insID=501"))
        ' The date is formatted yyyy-MM-dd so that it compares as text with the stored U_Date1.
        Assert.Equal("14 " & Format(Today, "yyyy-MM-dd"), Value("SELECT U_Nature || ' ' || U_Date1 FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=40"))
        Assert.Equal("Transfert effectué.", Host.Messages.Last())
    End Sub

    <Fact>
    Public Sub TransfertDepot_is_cancelled_and_the_card_goes_back_to_its_agency()
        TestSession.Open()
        TransfertDepot()
        ' The parameters row gets U_GrpDelnk=110 before the cancellation runs, the same setting
        ' the site wizard test uses.
        Sql("UPDATE [@IXVINOR_LOCAONE_PARAMS] SET U_GrpDelnk=110 WHERE Code='1'")
        TestSession.Annuler()
        ' The agency returns to A1 while the customer stays C0001.
        Assert.Equal("A1 C0001", Value("SELECT U_IXVINOR_AgenceInt || ' ' || customer FROM OINS WHERE insID=501"))
        ' The inner subquery brings the contract event's flag into the same string. Both the
        ' contract event and the equipment event of 501 must be marked 'Y'.
        Assert.Equal("Y Y", Value("SELECT (SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=40) || ' ' || U_Annule FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_insID=501"))
        ' After cancelling, the contract line of card 501 is still present exactly once.
        Assert.Equal("1", Value("SELECT COUNT(*) FROM CTR1 WHERE ContractID=40 AND InsID=501"))
    End Sub

    ' A model quotation (DocNum 9 in series 71, one line at 100 in VAT group C6) behind the active
    ' contract 40 of C0001 (customer group 100), and a contract 41 of C0002 (group 101) on quotation 10.
    Private Shared Sub DevisModeles()
        ' C0001 moves into group 100 and the new C0002 into group 101. Selecting on the customer
        ' group then separates contract 40 from contract 41.
        Sql("INSERT INTO OCRG (GroupCode, GroupName, GroupType) VALUES (100,'Grands comptes','C'), (101,'Autres','C')",
            "UPDATE OCRD SET GroupCode=100 WHERE CardCode='C0001'",
            "INSERT INTO OCRD (CardCode, CardName, CardType, GroupCode) VALUES ('C0002','Client Deux','C',101)",
            "INSERT INTO OITM (ItemCode, ItemName) VALUES ('LOC','Location')",
            "INSERT INTO NNM1 (Series, ObjectCode, SeriesName, Indicator) VALUES (71,'23','DM','2026')",
            "INSERT INTO OFPR (AbsEntry, Code, F_RefDate, T_RefDate, Indicator) VALUES (1,'2026','2026-01-01','2026-12-31','2026')",
            "INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, SrvcType, Status) VALUES (40,'C0001','Client Un','R','A'), (41,'C0002','Client Deux','R','A')",
            "INSERT INTO [@IXVINOR_CONTRATSERVICE] (Code, Name, U_NumDevis) VALUES ('40','40','9'), ('41','41','10')")
        ' DocNum is forced to 9 and 10 so that the quotations match the U_NumDevis values '9' and
        ' '10' stored for contracts 40 and 41.
        For Each d In {New With {.Num = 9, .Card = "C0001"}, New With {.Num = 10, .Card = "C0002"}}
            Dim q As SAPbobsCOM.Documents = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
            q.CardCode = d.Card
            q.Series = 71
            q.DocNum = d.Num
            q.DocDate = Today
            q.DocDueDate = Today
            q.Lines.ItemCode = "LOC"
            q.Lines.Quantity = 1
            q.Lines.UnitPrice = 100
            q.Lines.VatGroup = "C6"
            ' The DI API Add returns 0 on success. A failure here stops the fixture before any job
            ' runs.
            Assert.Equal(0, q.Add())
        Next
    End Sub

    <Fact>
    Public Sub ActuTarifs_previews_the_selected_model_quotations_and_updates_their_prices()
        TestSession.Open()
        DevisModeles()
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_ActuTarifs")
        Dim f As Form = SBOTools.SBOapp.Forms.ActiveForm
        Assert.Equal("IXVINOR_FAssATR", f.TypeEx)
        ' Group 100 contains only C0001, so only contract 40 and its quotation 9 are selected.
        Host.Type(f, "cSelGrpCli", "100")
        ' With recalculation ticked and a factor of 1.1, the line price goes from 100 to 100 × 1.1
        ' = 110.
        f.Items.Item("chRecalc").Click()
        Host.Type(f, "tFacteur", "1.1")
        ' The first bSuivant builds the preview grid. The second, after the queued answers,
        ' applies the change.
        f.Items.Item("bSuivant").Click()
        Dim g As Grid = f.Items.Item("ZeGrid").Specific
        Assert.Equal(1, g.Rows.Count)
        Assert.Equal(40, CInt(g.DataTable.GetValue("Contrat", 0)))
        Host.QueueAnswer(1) : Host.QueueAnswer(1)
        f.Items.Item("bSuivant").Click()
        Assert.Equal("110", Value("SELECT CAST(PriceBefDi AS INTEGER) FROM QUT1 INNER JOIN OQUT ON OQUT.DocEntry=QUT1.DocEntry WHERE DocNum=9"))
        ' Quotation 10 belongs to contract 41 in group 101. It stays at 100 because it was outside
        ' the selection.
        Assert.Equal("100", Value("SELECT CAST(PriceBefDi AS INTEGER) FROM QUT1 INNER JOIN OQUT ON OQUT.DocEntry=QUT1.DocEntry WHERE DocNum=10"))
        Assert.Equal("15", Value("SELECT U_Nature FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=40"))
    End Sub

    <Fact>
    Public Sub ActuTarifs_refuses_to_go_on_without_a_customer_group_and_changes_nothing_when_nothing_is_asked()
        TestSession.Open()
        DevisModeles()
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_ActuTarifs")
        Dim f As Form = SBOTools.SBOapp.Forms.ActiveForm
        ' With no group chosen, bSuivant shows the message and leaves the wizard on pane 1.
        f.Items.Item("bSuivant").Click()
        Assert.Equal("Vous devez sélectionner un groupe client.", Host.Messages.Last())
        Assert.Equal(1, f.PaneLevel)
        ' "(tous)" selects every group, so both contracts 40 and 41 appear in the preview.
        Host.Type(f, "cSelGrpCli", "(tous)")
        f.Items.Item("bSuivant").Click()
        Assert.Equal(2, CType(f.Items.Item("ZeGrid").Specific, Grid).Rows.Count)
        ' chRecalc was never ticked in this test, so the job reports that there is nothing to do.
        f.Items.Item("bSuivant").Click()
        Assert.Equal("Rien à effectuer.", Host.Messages.Last())
        ' DISTINCT over every quotation line yields the single value 100, which proves no price
        ' changed.
        Assert.Equal("100", Value("SELECT group_concat(DISTINCT CAST(PriceBefDi AS INTEGER)) FROM QUT1"))
    End Sub

    <Fact>
    Public Sub Saved_query_menus_list_pending_requests_and_equipment_asked_back()
        TestSession.Open()
        ' The contracts differ in status and in U_TypeLoc. Only contract 40 is expected in the
        ' first list.
        Sql("INSERT INTO OCTR (ContractID, CstmrCode, SrvcType, Status, U_TypeLoc) VALUES (40,'C0001','R','D','C'), (41,'C0001','R','A','C'), (42,'C0001','R','A','L')",
            "INSERT INTO OINS (insID, customer, itemCode, internalSN) VALUES (501,'C0001','GRUE','SN-501'), (502,'C0001','GRUE','SN-502')",
            "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] (Code, Name, U_insID, U_CardCode, U_ContractID, U_Date, U_Nature, U_Annule) VALUES ('1','1',501,'C0001',42,'20260301','12','N'), ('2','2',502,'C0001',42,'20260301','12','N'), ('3','3',502,'C0001',42,'20260302','7','N')")
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_LDemLP")
        Dim g As Grid = SBOTools.SBOapp.Forms.ActiveForm.Items.Item("gResult").Specific
        ' Every row of the grid is joined, so an extra row would show up as an extra value. The
        ' first list is read from column 0 and the second from column 1.
        Assert.Equal("40", String.Join(",", Enumerable.Range(0, g.Rows.Count).Select(Function(i) g.DataTable.GetValue(0, i).ToString())))
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_LResLD")
        g = SBOTools.SBOapp.Forms.ActiveForm.Items.Item("gResult").Specific
        Assert.Equal("501", String.Join(",", Enumerable.Range(0, g.Rows.Count).Select(Function(i) g.DataTable.GetValue(1, i).ToString())))
    End Sub

    <Fact>
    Public Sub ContratService_shows_the_addon_fields_saves_them_with_the_contract_and_opens_its_model_quotation()
        TestSession.Open()
        DevisModeles()
        ' Contact 1 and a description are put on contract 40, and series 71 is set as the
        ' parameters' series. The new quotation below is expected to carry all three.
        Sql("INSERT INTO OCPR (CntctCode, CardCode, Name) VALUES (1,'C0001','M. Martin')",
            "UPDATE OCTR SET CntctCode=1, Descriptio='Contrat grue' WHERE ContractID=40",
            "UPDATE [@IXVINOR_LOCAONE_PARAMS] SET U_Souche='71' WHERE Code='1'")
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_ContratService")
        Dim f As Form = SBOTools.SBOapp.Forms.ActiveForm
        Assert.Equal("60126", f.TypeEx)
        ' Each of these seven items must exist on the contract form once the add-on has hooked it.
        For Each uid In {"IXVINOR_Vtes", "IXVINOR_Hist", "IXVINOR_Avt", "IXVINOR_FNDoc", "IXVINOR_BPrev", "IXVINOR_GHis", "IXVINOR_FQte"}
            Assert.NotNull(f.Items.Item(uid))
        Next
        ' After menu 1281, typing 40 into item 10 and clicking "1" loads contract 40.
        SBOTools.SBOapp.ActivateMenuItem("1281")
        Host.Type(f, "10", "40")
        f.Items.Item("1").Click()
        ' The user data source shows quotation 9, taken from the add-on's row for contract 40.
        Assert.Equal("9", f.DataSources.UserDataSources.Item("IXVINOR_TNDoc").ValueEx)
        Host.Type(f, "IXVINOR_FQte", "3")
        f.Items.Item("1").Click()
        ' Saving the contract also stores the frequency typed into the add-on's row, and
        ' U_NumDevis is kept at 9.
        Assert.Equal("3 9", Value("SELECT U_FrequQte || ' ' || U_NumDevis FROM [@IXVINOR_CONTRATSERVICE] WHERE Code='40'"))
        ' Opens the linked quotation. The new active form must be for customer C0001.
        f.Items.Item("IXVINOR_FNDoc").Click()
        Dim q As Form = SBOTools.SBOapp.Forms.ActiveForm
        Assert.Equal("149", q.TypeEx)
        Assert.Equal("C0001", CType(q.Items.Item("4").Specific, EditText).Value)
        ' The quotation form is now active, so the contract form is reselected before its other
        ' button is clicked.
        f.Select()
        f.Items.Item("IXVINOR_BNDoc").Click()
        Dim n As Form = SBOTools.SBOapp.Forms.ActiveForm
        ' All six values are joined into one string so that one assertion reports every
        ' difference. The expected values are add mode, series 71 from the parameters, customer
        ' C0001, contact 1 and the contract's description.
        Assert.Equal("149 " & CInt(BoFormMode.fm_ADD_MODE) & " 71 C0001 1 Contrat grue", n.TypeEx & " " & CInt(n.Mode) & " " & CType(n.Items.Item("88").Specific, ComboBox).Value & " " & CType(n.Items.Item("4").Specific, EditText).Value & " " & CType(n.Items.Item("85").Specific, ComboBox).Value & " " & CType(n.Items.Item("14").Specific, EditText).Value)
    End Sub

    ' Prévisualiser: the periods of the contract as the periodic generation would make them, in
    ' the generation screen whose buttons can't generate.
    <Fact>
    Public Sub ContratService_preview_lists_the_periods_of_the_contract()
        TestSession.Open()
        DevisModeles()
        ' The contract runs from 1 January to 31 March with a frequency of 1 'M'. This gives three
        ' periods (January, February, March), which matches the three matrix rows checked below.
        Sql("UPDATE OCTR SET StartDate='2026-01-01', EndDate='2026-03-31', U_IXVINOR_TermEchu='N' WHERE ContractID=40",
            "UPDATE [@IXVINOR_CONTRATSERVICE] SET U_FrequQte=1, U_FrequUnite='M', U_JourGen=5, U_TypeDoc='F' WHERE Code='40'")
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_ContratService")
        Dim f As Form = SBOTools.SBOapp.Forms.ActiveForm
        SBOTools.SBOapp.ActivateMenuItem("6913")
        f.Select()
        SBOTools.SBOapp.ActivateMenuItem("1281")
        Host.Type(f, "10", "40")
        f.Items.Item("1").Click()
        f.Items.Item("IXVINOR_Vtes").Click()
        f.Items.Item("IXVINOR_BPrev").Click()
        Dim g As Form = SBOTools.SBOapp.Forms.ActiveForm
        Assert.Equal("IXVINOR_GenDoc", g.TypeEx)
        ' In preview mode the generation screen opens with its generate button disabled.
        Assert.False(g.Items.Item("bGenerer").Enabled)
        Assert.Equal(3, CType(g.Items.Item("Matrix").Specific, Matrix).RowCount)
    End Sub

    <Fact>
    Public Sub FicheEquipement_and_FicheClient_show_the_framework_contract_button_by_whether_the_contract_file_exists()
        TestSession.Open()
        ' The file is written under the test data folder, so C0001's path exists. The path of
        ' C0002 does not, and the button caption follows that difference.
        Dim doc As String = IO.Path.Combine(SAPbobsCOM.CompanyDb.DataDir, "ContratCadre_C0001.doc")
        IO.File.WriteAllText(doc, "contrat")
        Sql("UPDATE OCRD SET U_IXVINOR_ContratC='" & doc & "' WHERE CardCode='C0001'",
            "INSERT INTO OCRD (CardCode, CardName, CardType, U_IXVINOR_ContratC) VALUES ('C0002','Client Deux','C','/nulle/part.doc')",
            "INSERT INTO OINS (insID, customer, itemCode, internalSN) VALUES (501,'C0001','GRUE','SN-501'), (502,'C0002','GRUE','SN-502')")
        ' Each case gives a menu to open, the form type, the key item, the key and the expected
        ' caption. An empty menu reuses the form opened by the case before it.
        For Each c In {New With {.Menu = "IXVINOR_LocaOne_FicheEquipement", .Type = "60150", .Item = "43", .Key = "SN-501", .Caption = "Contrat Cadre"},
                       New With {.Menu = "", .Type = "60150", .Item = "43", .Key = "SN-502", .Caption = "Créer contrat cadre"},
                       New With {.Menu = "2561", .Type = "134", .Item = "5", .Key = "C0001", .Caption = "Contrat Cadre"},
                       New With {.Menu = "", .Type = "134", .Item = "5", .Key = "C0002", .Caption = "Créer contrat cadre"}}
            If c.Menu <> "" Then SBOTools.SBOapp.ActivateMenuItem(c.Menu)
            Dim f As Form = SBOTools.SBOapp.Forms.ActiveForm
            Assert.Equal(c.Type, f.TypeEx)
            SBOTools.SBOapp.ActivateMenuItem("1281")
            ' The key is typed into the form's own key field, item 43 on the equipment form and
            ' item 5 on the customer form.
            Host.Type(f, c.Item, c.Key)
            f.Items.Item("1").Click()
            Assert.Equal(c.Caption, CType(f.Items.Item("IXVINOR_CtCd").Specific, Button).Caption)
        Next
    End Sub

    <Fact>
    Public Sub Devis_modele_opened_for_update_cannot_be_closed_until_it_is_saved()
        TestSession.Open()
        DevisModeles()
        ' Opens quotation 9 for updating on behalf of contract 40. The returned object records
        ' whether the quotation was saved.
        Dim d As frmDevis = frmDevis.OpenDevisUpdate("9", "40")
        Dim q As Form = SBOTools.SBOapp.Forms.ActiveForm
        Assert.Equal("149", q.TypeEx)
        ' Closing before any save is refused with a message, and the same form stays active.
        q.Close()
        Assert.Equal("Vous devez modifier le devis avant de fermer la fenêtre", Host.Messages.Last())
        Assert.Same(q, SBOTools.SBOapp.Forms.ActiveForm)
        Host.Type(q, "14", "Contrat 40")
        ' Changing the remarks and saving with "1" sets Updated.
        q.Items.Item("1").Click()
        Assert.True(d.Updated)
        Dim n As Integer = Host.Messages.Count
        ' Once the quotation is saved, closing adds no message. Looking the form up afterwards
        ' throws because it no longer exists.
        q.Close()
        Assert.Equal(n, Host.Messages.Count)
        Assert.ThrowsAny(Of Exception)(Function() SBOTools.SBOapp.Forms.Item(q.UniqueID))
    End Sub

    <Fact>
    Public Sub Chantiers_created_from_a_wizard_fills_the_wizards_address()
        TestSession.Open()
        Sql("INSERT INTO OCRY (Code, Name) VALUES ('FR','France')", "UPDATE [@IXVINOR_LOCAONE_PARAMS] SET U_GrpDelnk=110 WHERE Code='1'")
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_AssMES")
        Dim mes As Form = SBOTools.SBOapp.Forms.ActiveForm
        ' The customer is set directly in the wizard's data source. The button handler is then
        ' called with the wizard's form ID.
        mes.DataSources.UserDataSources.Item("Client").ValueEx = "C0001"
        frmAssistantMiseEnService.frmAssistantMiseEnService_bCreer_Click(mes.UniqueID)
        Dim f As Form = SBOTools.SBOapp.Forms.ActiveForm
        Assert.Equal("IXVINOR_Chant", f.TypeEx)
        Assert.Equal(BoFormMode.fm_ADD_MODE, f.Mode)
        ' The site form opens in add mode with the wizard's customer already filled in.
        Assert.Equal("C0001", CType(f.Items.Item("tCodeCli").Specific, EditText).Value)
        Host.Type(f, "tNomChan", "Gare")
        Host.Type(f, "tAdr1Chan", "1 rue du Quai")
        ' Saving returns to the wizard and copies the site's name and first address line into the
        ' wizard's Nom and Adresse1 data sources.
        f.Items.Item("1").Click()
        Assert.Same(mes, SBOTools.SBOapp.Forms.ActiveForm)
        Assert.Equal("Gare|1 rue du Quai", mes.DataSources.UserDataSources.Item("Nom").ValueEx & "|" & mes.DataSources.UserDataSources.Item("Adresse1").ValueEx)
    End Sub

    ' Two sites of C0001; the card 501 of C0001 stands at "Port", and so does the card 502 of another customer.
    Private Shared Function Chantiers() As Form
        Sql("INSERT INTO OCRY (Code, Name) VALUES ('FR','France')",
            "INSERT INTO [@IXVINOR_CHANTIERS] (Code, Name, U_Nom, U_Adr1, U_Adr2, U_Adr3, U_CP, U_Ville, U_Pays, U_CodeCli) VALUES ('1','1','Gare','1 rue du Quai','','','75001','Paris','FR','C0001'), ('2','2','Port','2 quai Sud','','','13002','Marseille','FR','C0001')",
            "INSERT INTO OINS (insID, customer, itemCode, internalSN, instLction, street) VALUES (501,'C0001','GRUE','SN-501','Port','2 quai Sud'), (502,'C0002','GRUE','SN-502','Port','2 quai Sud')")
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_Chantiers")
        ' Returns the sites form that the menu opens. The tests expect it to be in find mode.
        Return SBOTools.SBOapp.Forms.ActiveForm
    End Function

    <Fact>
    Public Sub Chantiers_finds_a_site_and_its_new_address_reaches_the_cards_there()
        TestSession.Open()
        Dim f As Form = Chantiers()
        Assert.Equal(BoFormMode.fm_FIND_MODE, f.Mode)
        Host.Type(f, "tNomChan", "or")
        ' The pick queued before the click chooses site code 2 from the results of the search on
        ' "or".
        Host.QueuePick("2")
        f.Items.Item("1").Click()
        Assert.Equal(BoFormMode.fm_OK_MODE, f.Mode)
        Assert.Equal("Port|2 quai Sud", CType(f.Items.Item("tNomChan").Specific, EditText).Value & "|" & CType(f.Items.Item("tAdr1Chan").Specific, EditText).Value)
        Host.Type(f, "tAdr1Chan", "9 quai Nord")
        Host.Type(f, "tVille", "Toulon")
        ' Typing into a loaded site switches the form to update mode.
        Assert.Equal(BoFormMode.fm_UPDATE_MODE, f.Mode)
        f.Items.Item("1").Click()
        Assert.Equal("9 quai Nord|Toulon|13002|FR", Value("SELECT U_Adr1 || '|' || U_Ville || '|' || U_CP || '|' || U_Pays FROM [@IXVINOR_CHANTIERS] WHERE Code='2'"))
        ' Card 501 of C0001 at "Port" gets the new street and city. It also gets the site's
        ' unchanged zip 13002 and country FR.
        Assert.Equal("9 quai Nord|Toulon|13002|FR", Value("SELECT street || '|' || city || '|' || zip || '|' || country FROM OINS WHERE insID=501"))
        ' Card 502 is also at "Port" but belongs to C0002, so its street stays unchanged.
        Assert.Equal("2 quai Sud", Value("SELECT street FROM OINS WHERE insID=502"))
    End Sub

    <Fact>
    Public Sub Chantiers_renames_a_site_found()
        TestSession.Open()
        Dim f As Form = Chantiers()
        Host.QueuePick("2")
        f.Items.Item("1").Click()
        Host.Type(f, "tNomChan", "Port Est")
        f.Items.Item("1").Click()
        ' Only the picked site is renamed. The ordered subquery makes group_concat list code 1
        ' before code 2.
        Assert.Equal("Gare,Port Est", Value("SELECT group_concat(U_Nom) FROM (SELECT U_Nom FROM [@IXVINOR_CHANTIERS] ORDER BY Code)"))
    End Sub

    <Fact>
    Public Sub Chantiers_deletes_an_unused_site_and_refuses_to_delete_one_a_card_stands_at()
        TestSession.Open()
        Dim f As Form = Chantiers()
        Host.QueuePick("2")
        f.Items.Item("1").Click()
        ' Site 2, "Port", has card 501 standing there, so the deletion is refused.
        f.Items.Item("bDelete").Click()
        Assert.Equal("Impossible de supprimer ce chantier car il est utilisé.", Host.Messages.Last())
        SBOTools.SBOapp.ActivateMenuItem("1281")
        ' Site 1, "Gare", has no card. After the queued confirmation it is deleted, only code 2
        ' remains, and the form returns to find mode.
        Host.QueuePick("1")
        f.Items.Item("1").Click()
        Host.QueueAnswer(1)
        f.Items.Item("bDelete").Click()
        Assert.Equal("Le chantier Gare a été supprimé.", Host.Messages.Last())
        Assert.Equal("2", Value("SELECT group_concat(Code) FROM [@IXVINOR_CHANTIERS]"))
        Assert.Equal(BoFormMode.fm_FIND_MODE, f.Mode)
    End Sub

    <Fact>
    Public Sub Chantiers_adds_a_site_from_its_menu_but_not_a_second_one_of_the_same_name()
        TestSession.Open()
        Dim f As Form = Chantiers()
        ' Menu 1282 puts the form into add mode.
        SBOTools.SBOapp.ActivateMenuItem("1282")
        Assert.Equal(BoFormMode.fm_ADD_MODE, f.Mode)
        Host.Type(f, "tCodeCli", "C0001")
        Host.Type(f, "tNomChan", "Gare")
        ' C0001 already has a site named "Gare", so saving is refused with the message.
        f.Items.Item("1").Click()
        Assert.Equal("Ce Chantier existe déja", Host.Messages.Last())
        Host.Type(f, "tNomChan", "Dépôt")
        Host.Type(f, "tVille", "Lyon")
        f.Items.Item("1").Click()
        ' The new site takes code 3, after codes 1 and 2. It gets country FR although none was
        ' typed, and FR is the only country in OCRY here.
        Assert.Equal("3|Dépôt|Lyon|FR|C0001", Value("SELECT Code || '|' || U_Nom || '|' || U_Ville || '|' || U_Pays || '|' || U_CodeCli FROM [@IXVINOR_CHANTIERS] WHERE Code='3'"))
        Assert.Equal(BoFormMode.fm_OK_MODE, f.Mode)
        ' After a successful add, the form is in OK mode and its delete button is enabled.
        Assert.True(f.Items.Item("bDelete").Enabled)
    End Sub

End Class
