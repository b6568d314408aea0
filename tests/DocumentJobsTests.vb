Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports Word = Microsoft.Office.Interop.Word
Imports Xunit
Imports LorriNo
Imports SAPbouiCOM
Imports LocaOne

' The periodic documents of the service contracts (Génération des documents périodiques): the
' active contracts due, their model quotation and series, one document per period; and the Word
' documents of the contracts: a template of the parameters' folders chosen, copied and filled.
<Collection("CompanyDb")>
Public Class DocumentJobsTests
    Implements IDisposable

    ' The program reads its French dates (CDate("31/12/2099")) as the French client does.
    Private ReadOnly mCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

    ''' <summary>
    ''' mCulture was captured by the field initializer before this line, so Dispose restores the
    ''' thread's original culture.
    ''' </summary>
    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Threading.Thread.CurrentThread.CurrentCulture = mCulture
    End Sub

    ''' <summary>
    ''' Runs the SQL straight on the company connection, outside the business objects.
    ''' </summary>
    Private Shared Sub Sql(ByVal pSQL As String)
        SAPbobsCOM.CompanyDb.Execute(SAPbobsCOM.CompanyDb.Connection, pSQL)
    End Sub

    ''' <summary>
    ''' Inside this class Val means this function and not Microsoft.VisualBasic.Val: it gives the
    ''' first value of the query as text.
    ''' </summary>
    Private Shared Function Val(ByVal pSQL As String) As String
        Return CStr(SBOTools.GetSelect(pSQL))
    End Function

    ' A customer, a model quotation with one line, series for the documents and a monthly contract
    ' from 1 Jan 2026 to 31 Dec 2026 whose documents are of pTypeDoc (C, L or F).
    Private Shared Sub NewContract(ByVal pTypeDoc As String)
        ' Any error from DeleteSetting, as when nothing was saved yet, is ignored.
        TestSession.Open()
        ' The screen restores the last filters saved by the user: the test starts with none.
        Try
            DeleteSetting("LocaOne", "GenereDocs_LastParams")
        Catch ex As Exception
        End Try
        Dim bp As SAPbobsCOM.BusinessPartners = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
        bp.CardCode = "CLOC1"
        bp.CardName = "Client"
        ' Add returns 0 on success.
        Assert.Equal(0, bp.Add())
        Sql("INSERT INTO OITM (ItemCode, ItemName) VALUES ('LOC1', 'Location mensuelle')")
        ' One series each for orders (17), deliveries (15), invoices (13) and drafts (112), each
        ' with a distinct next number.
        Sql("INSERT INTO NNM1 (Series, ObjectCode, SeriesName, NextNumber) VALUES (71, '17', 'BC-LOC', 5001), (72, '15', 'BL-LOC', 6001), (73, '13', 'FA-LOC', 7001), (74, '112', 'BROUILLON', 8001)")
        Dim dm As SAPbobsCOM.Documents = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
        dm.CardCode = "CLOC1"
        dm.Lines.ItemCode = "LOC1"
        dm.Lines.Quantity = 1
        dm.Lines.UnitPrice = 150
        Assert.Equal(0, dm.Add())
        ' The quotation just added has the highest DocNum, which the contract row below stores as
        ' its model.
        Dim numDevis As String = Val("SELECT MAX(DocNum) FROM OQUT")
        ' InStr gives 1, 2 or 3 for C, L or F, and Choose picks the series: "L" gives 2 and then
        ' 72.
        Dim souche As String = CStr(Choose(InStr("CLF", pTypeDoc), 71, 72, 73))
        ' Contract 1 is active and runs from 1 Jan to 31 Dec 2026.
        Sql("INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, StartDate, EndDate, Status, SrvcType, Descriptio, U_IXVINOR_TermEchu, U_IXVINOR_FINCTR) VALUES (1, 'CLOC1', 'Client', '2026-01-01', '2026-12-31', 'A', 'R', 'Location', 'N', '2026-12-31')")
        ' U_JourGen 5 is why the February document is expected on 5 Feb.
        Sql("INSERT INTO [@IXVINOR_CONTRATSERVICE] (Code, Name, U_NumDevis, U_FrequQte, U_FrequUnite, U_TypeDoc, U_JourGen, U_Souche) VALUES ('1', '1', '" & numDevis & "', 1, 'M', '" & pTypeDoc & "', 5, '" & souche & "')")
    End Sub

    ' Opens the screen from its menu and sets the periods and document types as the user does.
    Private Shared Function OpenScreen(ByVal pDateDu As String, ByVal pDateAu As String, ByVal pMoteur As String, ByVal ParamArray pTypes() As String) As Form
        ' The screen is reached through its menu, as a user reaches it.
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_GenereDocuments")
        Dim f As Form = SBOTools.SBOapp.Forms.ActiveForm
        Assert.Equal("IXVINOR_GenDoc", f.TypeEx)
        Host.Type(f, "DateDu", pDateDu)
        Host.Type(f, "DateAu", pDateAu)
        For Each c As String In New String() {"cCdes", "cLivr", "cFact", "cVerif"}
            ' A click toggles a box, so only the boxes whose state differs are clicked; cVerif is
            ' never asked for and ends unticked.
            If CType(f.Items.Item(c).Specific, CheckBox).Checked <> pTypes.Contains(c) Then f.Items.Item(c).Click()
        Next
        ' pMoteur picks one of V1 to V5 by value in the cMoteur combo.
        CType(f.Items.Item("cMoteur").Specific, ComboBox).Select(pMoteur, BoSearchKey.psk_ByValue)
        Return f
    End Function

    <Theory>
    <InlineData("V1", "C", "ORDR", 71, 3)>
    <InlineData("V2", "L", "ODLN", 72, 3)>
    <InlineData("V3", "F", "OINV", 73, 3)>
    <InlineData("V4", "F", "OINV", 73, 3)>
    <InlineData("V5", "F", "OINV", 73, 3)>
    Public Sub Generer_makes_one_document_per_period_from_the_model_quotation(ByVal pMoteur As String, ByVal pTypeDoc As String, ByVal pTable As String, ByVal pSouche As Integer, ByVal pNb As Integer)
        NewContract(pTypeDoc)
        ' January to March is three monthly periods, so three rows and three documents are
        ' expected.
        Dim f As Form = OpenScreen("20260101", "20260331", pMoteur, "cCdes", "cLivr", "cFact")
        f.Items.Item("bGenerer").Click()
        Dim m As Matrix = f.Items.Item("Matrix").Specific
        Assert.Equal(pNb, m.RowCount)
        Assert.Equal("Ok", CType(m.Columns.Item("mcInfo").Cells.Item(1).Specific, EditText).Value)
        ' The documents are counted in the table of their type, with the expected series, contract
        ' and customer.
        Assert.Equal(CStr(pNb), Val("SELECT COUNT(*) FROM " & pTable & " WHERE U_IXVINOR_ContractID='1' AND Series=" & pSouche & " AND CardCode='CLOC1'"))
        Dim doc As SAPbobsCOM.Recordset = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' DoQuery stands on the first record, so after MoveNext the second latest period is read:
        ' February, dated on the 5th, covering 1 to 28 Feb, with a total of 1 × 150.
        doc.DoQuery("SELECT DocDate, U_IXVINOR_DebPer, U_IXVINOR_FinPer, DocTotal FROM " & pTable & " ORDER BY U_IXVINOR_DebPer DESC")
        doc.MoveNext()
        Assert.Equal(#2/5/2026#, doc.Fields.Item(0).Value)
        Assert.Equal(#2/1/2026#, doc.Fields.Item(1).Value)
        Assert.Equal(#2/28/2026#, doc.Fields.Item(2).Value)
        Assert.Equal(150.0, doc.Fields.Item(3).Value)
        Assert.Equal("Traitements terminés.", Host.Messages.Last)
        ' The host's document printing is opened for what was made.
        Assert.Equal("2058", SBOTools.SBOapp.Forms.ActiveForm.TypeEx)
    End Sub

    ' A contract with no series of its own gets its documents in the default series.
    <Fact>
    Public Sub Generer_puts_a_contract_without_series_in_the_default_series()
        NewContract("F")
        ' An empty U_Souche still yields a single invoice in series 73.
        Sql("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_Souche='' WHERE Code='1'")
        OpenScreen("20260101", "20260131", "V5", "cFact").Items.Item("bGenerer").Click()
        Assert.Equal("73", Val("SELECT GROUP_CONCAT(Series) FROM OINV"))
    End Sub

    ' V4 counts from the contract's start when nothing was issued, and reaches its last period.
    <Fact>
    Public Sub Generer_V4_issues_every_period_to_the_contract_end_and_marks_the_last()
        NewContract("F")
        ' The contract now ends on 28 Feb, with U_IXVINOR_FINCTR set to 31 Jan.
        Sql("UPDATE OCTR SET EndDate='2026-02-28', U_IXVINOR_FINCTR='2026-01-31' WHERE ContractID=1")
        OpenScreen("20260101", "20260228", "V4", "cFact").Items.Item("bGenerer").Click()
        ' The inner ORDER BY puts the periods in date order before GROUP_CONCAT joins them.
        Assert.Equal("2026-01-01/2026-01-31 2026-02-01/2026-02-28", Val("SELECT GROUP_CONCAT(U_IXVINOR_DebPer || '/' || U_IXVINOR_FinPer, ' ') FROM (SELECT * FROM OINV ORDER BY U_IXVINOR_DebPer)"))
        ' The contract is expected to carry the mark "FO" once its last period has been issued.
        Assert.Equal("FO", Val("SELECT U_IXVINOR_SUIVIREN FROM OCTR WHERE ContractID=1"))
    End Sub

    <Fact>
    Public Sub Previsu_lists_the_periods_then_GenererS_makes_drafts_of_the_ticked_rows_and_marks_the_last_period()
        NewContract("F")
        ' March becomes the contract's last period.
        Sql("UPDATE OCTR SET EndDate='2026-03-31', U_IXVINOR_FINCTR='2026-02-28' WHERE ContractID=1")
        Dim f As Form = OpenScreen("20260101", "20260331", "V5", "cFact")
        ' oPreenr asks for drafts, and Previsu only lists the periods: no draft exists yet.
        f.Items.Item("oPreenr").Click()
        f.Items.Item("Previsu").Click()
        Dim m As Matrix = f.Items.Item("Matrix").Specific
        Assert.Equal(3, m.RowCount)
        Assert.Equal("0", Val("SELECT COUNT(*) FROM ODRF"))
        ' The user unticks February, then generates the selection.
        Host.DoubleClickCell(f, "Matrix", "mcGen", 2)
        f.Items.Item("bGenererS").Click()
        ' Two invoice drafts (ObjType 13) and no invoice.
        Assert.Equal("2", Val("SELECT COUNT(*) FROM ODRF WHERE ObjType=13 AND U_IXVINOR_ContractID='1'"))
        Assert.Equal("0", Val("SELECT COUNT(*) FROM OINV"))
        ' The mark "FO" is set even though February was left out.
        Assert.Equal("FO", Val("SELECT U_IXVINOR_SUIVIREN FROM OCTR WHERE ContractID=1"))
    End Sub

    ' With neither a period start nor a document start, the periods run from the contract's start.
    <Theory>
    <InlineData("V4")>
    <InlineData("V5")>
    Public Sub Previsu_without_start_dates_lists_the_periods_from_the_contract_start(ByVal pMoteur As String)
        NewContract("F")
        ' An empty DateDu makes the periods start from the contract's start: three months to 31
        ' Mar.
        Dim f As Form = OpenScreen("", "20260331", pMoteur, "cFact")
        f.Items.Item("Previsu").Click()
        Assert.Equal(3, CType(f.Items.Item("Matrix").Specific, Matrix).RowCount)
    End Sub

    <Fact>
    Public Sub A_period_already_issued_or_frozen_is_not_listed_again()
        NewContract("F")
        Dim f As Form = OpenScreen("20260101", "20260131", "V3", "cFact")
        ' January is issued first, so only later periods can be listed.
        f.Items.Item("bGenerer").Click()
        Assert.Equal("1", Val("SELECT COUNT(*) FROM OINV"))
        ' Two events on contract 1, natures 3 and 4, dated 1 and 28 Feb.
        Sql("INSERT INTO [@IXVINOR_LOCAONE_EVTCS] (Code, Name, U_ContractID, U_Nature, U_Date1, U_Annule) VALUES ('1', '1', 1, 3, '2026-02-01', 'N'), ('2', '2', 1, 4, '2026-02-28', 'N')")
        ' Extending the end date to 30 Apr leaves March and April, so the first row is 1 Mar in
        ' the French short date form.
        Host.Type(f, "DateAu", "20260430")
        f.Items.Item("Previsu").Click()
        Dim m As Matrix = f.Items.Item("Matrix").Specific
        Assert.Equal(2, m.RowCount)
        Assert.Equal(#3/1/2026#.ToShortDateString, CType(m.Columns.Item("mcDate").Cells.Item(1).Specific, EditText).Value)
    End Sub

    ' A contract frozen with no end of the freeze yet has no period to bill.
    <Fact>
    Public Sub A_contract_frozen_without_an_end_lists_no_period()
        NewContract("F")
        ' Only the nature 3 event is present, with no nature 4 row.
        Sql("INSERT INTO [@IXVINOR_LOCAONE_EVTCS] (Code, Name, U_ContractID, U_Nature, U_Date1, U_Annule) VALUES ('1', '1', 1, 3, '2026-02-01', 'N')")
        Dim f As Form = OpenScreen("20260101", "20260331", "V5", "cFact")
        f.Items.Item("Previsu").Click()
        Assert.Equal(0, CType(f.Items.Item("Matrix").Specific, Matrix).RowCount)
    End Sub

    <Fact>
    Public Sub Generer_refuses_without_an_end_date_and_the_screen_restores_the_last_filters()
        NewContract("F")
        ' An empty DateAu with no document end date is refused before anything is made.
        Dim f As Form = OpenScreen("20260101", "", "V5", "cFact")
        f.Items.Item("bGenerer").Click()
        Assert.Equal("Vous devez au minimum indiquer soit une date de fin de période, soit une date de fin de pièce à générer.", Host.Messages.Last)
        Assert.Equal("0", Val("SELECT COUNT(*) FROM OINV"))
        ' Reopening the menu builds a new form filled from the filters of the refused run.
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_GenereDocuments")
        Dim f2 As Form = SBOTools.SBOapp.Forms.ActiveForm
        Assert.NotEqual(f.UniqueID, f2.UniqueID)
        Assert.Equal("20260101", SBOTools.GetValEditText(f2.UniqueID, "DateDu"))
        Assert.True(SBOTools.GetValCheckBox(f2.UniqueID, "cFact"))
        Assert.False(SBOTools.GetValCheckBox(f2.UniqueID, "cLivr"))
    End Sub

    ' The contract form's Word button opens the choice of the amendment templates of the folder.
    Private Shared Function OpenTemplateChoice() As Form
        ' The contract is found through the find mode, by typing 1 in item "10" and clicking item
        ' "1", before its Word button is clicked.
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_ContratService")
        Dim ctr As Form = SBOTools.SBOapp.Forms.ActiveForm
        ctr.Mode = BoFormMode.fm_FIND_MODE
        Host.Type(ctr, "10", "1")
        ctr.Items.Item("1").Click()
        ctr.Items.Item("IXVINOR_Avt").Click()
        Dim sel As Form = SBOTools.SBOapp.Forms.ActiveForm
        Assert.Equal("IXVINOR_SelModCont", sel.TypeEx)
        Return sel
    End Function

    <Fact>
    Public Sub Document_Word_of_the_contract_lists_the_templates_and_copies_the_chosen_one()
        NewContract("F")
        TestSession.MergeFunctions()
        ' The folder given back holds the template; the tests look for the filled copies in its
        ' "docs" subfolder.
        Dim dir As String = TestSession.TemplateFolders("Avenant.doc", "Avenant au contrat $[OCTR.ContractID] de $[OCTR.NBMOIS] mois, $[OCTR.Periodicite]")
        Dim sel As Form = OpenTemplateChoice()
        Dim m As Matrix = sel.Items.Item("Matrix").Specific
        Assert.Equal(1, m.RowCount)
        Assert.EndsWith("Avenant.doc", CType(m.Columns.Item("Fichier").Cells.Item(1).Specific, EditText).Value)
        ' Clicking the cell of row 1 chooses the only template before Ok.
        Host.ClickCell(sel, "Matrix", "Fichier", 1)
        sel.Items.Item("bOk").Click()
        ' The copy is named after the amendment, the customer and the contract.
        Dim made() As String = Directory.GetFiles(Path.Combine(dir, "docs"), "Av_Contrat_CLOC1_Cnt1_*.doc")
        Assert.Equal(1, made.Length)
        Using wd = WordprocessingDocument.Open(made(0), False)
            ' A contract running Jan to Dec gives NBMOIS 12, and its monthly frequency gives
            ' "Mensuelle".
            Assert.Equal("Avenant au contrat 1 de 12 mois, Mensuelle", wd.MainDocumentPart.Document.Body.InnerText)
        End Using
    End Sub

    ' The amendment of the cards pIns of customer CLOC1, made from the first template of the folder.
    Private Shared Sub MergeCards(ByVal pPrefix As String, ByVal ParamArray pIns() As Integer)
        ' The parameters are shared members set before the Load, whose return value is the uid of
        ' the form it opens.
        frmSelectionModeleContrat.ResetParam()
        frmSelectionModeleContrat.CardCode = "CLOC1"
        frmSelectionModeleContrat.insID = pIns
        frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
        frmSelectionModeleContrat.PrefixDoc = pPrefix
        Dim sel As Form = SBOTools.SBOapp.Forms.Item(frmSelectionModeleContrat.frmSelectionModeleContrat_Load())
        Host.ClickCell(sel, "Matrix", "Fichier", 1)
        sel.Items.Item("bOk").Click()
    End Sub

    ' Given no contract, each card's amendment goes to that card's own contract.
    <Fact>
    Public Sub Document_Word_of_several_cards_is_attached_to_the_contract_of_each_card()
        NewContract("F")
        TestSession.MergeFunctions()
        TestSession.TemplateFolders("Restitution.doc", "Restitution de $[OINS.internalSN]")
        ' Each card is on a different contract: 501 on contract 1 and 502 on contract 2.
        Sql("INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, StartDate, EndDate, Status, SrvcType) VALUES (2, 'CLOC1', 'Client', '2026-01-01', '2026-12-31', 'A', 'R')")
        Sql("INSERT INTO OINS (insID, customer, custmrName, itemCode, internalSN) VALUES (501, 'CLOC1', 'Client', 'LOC1', 'SN1'), (502, 'CLOC1', 'Client', 'LOC1', 'SN2')")
        Sql("INSERT INTO CTR1 (ContractID, Line, InsID, ItemCode, InternalSN) VALUES (1, 0, 501, 'LOC1', 'SN1'), (2, 0, 502, 'LOC1', 'SN2')")
        MergeCards("Av_restitutionContrat", 501, 502)
        ' The attachment of contract 2 is named "Av_restitutionContrat" (21 characters), "_CLOC1"
        ' (6) and "_FE502" (6), so 33 characters are compared.
        Assert.Equal("Av_restitutionContrat_CLOC1_FE502", Val("SELECT substr(FileName, 1, 33) FROM ATC1 WHERE AbsEntry=(SELECT AtcEntry FROM OCTR WHERE ContractID=2)"))
    End Sub

    ' A template that lists the cards makes one document for them all, also after one made for a
    ' single card.
    <Fact>
    Public Sub Document_Word_listing_the_cards_is_made_for_several_cards_after_one_for_a_single_card()
        NewContract("F")
        TestSession.MergeFunctions()
        Dim dir As String = TestSession.TemplateFolders("Liste.doc", "<FOREACH:CTR1>$[CTR1.InternalSN] <NEXT:CTR1>")
        Sql("INSERT INTO OINS (insID, customer, custmrName, itemCode, internalSN) VALUES (501, 'CLOC1', 'Client', 'LOC1', 'SN1'), (502, 'CLOC1', 'Client', 'LOC1', 'SN2')")
        Sql("INSERT INTO CTR1 (ContractID, Line, InsID, ItemCode, InternalSN) VALUES (1, 0, 501, 'LOC1', 'SN1'), (1, 1, 502, 'LOC1', 'SN2')")
        ' A document is made for card 501 alone, then one for both cards; the second is expected
        ' to list both serials.
        MergeCards("Av_Gel", 501)
        MergeCards("Av_Degel", 501, 502)
        Dim made() As String = Directory.GetFiles(Path.Combine(dir, "docs"), "Av_Degel_*.doc")
        Assert.Equal(1, made.Length)
        Using wd = WordprocessingDocument.Open(made(0), False)
            Assert.Equal("SN1 SN2 ", wd.MainDocumentPart.Document.Body.InnerText)
        End Using
    End Sub

    <Fact>
    Public Sub Document_Word_with_an_empty_template_folder_lists_nothing_and_Ok_refuses()
        NewContract("F")
        ' With an empty template folder, the list is empty and Ok with no row chosen shows the
        ' message.
        TestSession.TemplateFolders("", "")
        Dim sel As Form = OpenTemplateChoice()
        Assert.Equal(0, CType(sel.Items.Item("Matrix").Specific, Matrix).RowCount)
        sel.Items.Item("bOk").Click()
        Assert.Equal("Veuillez selectionner un modèle puis valider", Host.Messages.Last)
    End Sub

    ' The customer card's button fills the chosen template with the customer in Word; once made,
    ' the button shows that document instead of making it again.
    <Fact>
    Public Sub Framework_contract_is_made_from_the_customer_card_then_shown_instead_of_made_again()
        NewContract("F")
        Dim dir As String = TestSession.TemplateFolders("Cadre.doc", "Contrat cadre de $[OCRD.CardName]")
        ' The customer card is opened, put in find mode (1281), and searched on CLOC1 in item "5"
        ' with item "1".
        SBOTools.SBOapp.ActivateMenuItem("2561")
        Dim bp As Form = SBOTools.SBOapp.Forms.ActiveForm
        SBOTools.SBOapp.ActivateMenuItem("1281")
        Host.Type(bp, "5", "CLOC1")
        bp.Items.Item("1").Click()
        bp.Items.Item("IXVINOR_CtCd").Click()
        Dim sel As Form = SBOTools.SBOapp.Forms.ActiveForm
        Host.ClickCell(sel, "Matrix", "Fichier", 1)
        sel.Items.Item("bOk").Click()
        ' The last running Word holds the filled document; its range text ends with one paragraph
        ' return.
        Assert.Equal("Contrat cadre de Client" & vbCr, Word.ApplicationClass.Running.Last().ActiveDocument.Range().Text)
        ' The second click shows the loading status, and docs still holds one file, so no second
        ' copy is made.
        bp.Items.Item("IXVINOR_CtCd").Click()
        Assert.Equal("Chargement du document...", Host.LastStatus)
        Assert.Equal(1, Directory.GetFiles(Path.Combine(dir, "docs")).Length)
    End Sub

    <Fact>
    Public Sub Document_Word_of_a_request_fills_the_template_and_attaches_it_to_the_contract()
        NewContract("F")
        Dim dir As String = TestSession.TemplateFolders("Demande.doc", "Demande de $[OCRD.CardName] : contrat $[OCTR.ContractID], $[OCTR.Periodicite], $[OITM.ItemName]")
        frmSelectionModeleContrat.ResetParam()
        frmSelectionModeleContrat.CardCode = "CLOC1"
        ' With a contract and an item given, the OCTR and OITM marks are filled too.
        frmSelectionModeleContrat.ContractID = 1
        frmSelectionModeleContrat.itemCode = "LOC1"
        frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
        frmSelectionModeleContrat.PrefixDoc = "Av_Demande"
        Dim sel As Form = SBOTools.SBOapp.Forms.Item(frmSelectionModeleContrat.frmSelectionModeleContrat_Load())
        Host.ClickCell(sel, "Matrix", "Fichier", 1)
        sel.Items.Item("bOk").Click()
        Dim made() As String = Directory.GetFiles(Path.Combine(dir, "docs"), "Av_Demande_CLOC1_Cnt1_*.doc")
        Assert.Equal(1, made.Length)
        Using wd = WordprocessingDocument.Open(made(0), False)
            Assert.Equal("Demande de Client : contrat 1, Mensuelle, Location mensuelle", wd.MainDocumentPart.Document.Body.InnerText)
        End Using
        ' A non-zero AtcEntry means the document was attached to contract 1.
        Assert.NotEqual("0", Val("SELECT COALESCE(AtcEntry, 0) FROM OCTR WHERE ContractID=1"))
    End Sub

    <Fact>
    Public Sub Document_Word_of_an_exchange_names_the_replaced_and_the_new_equipment()
        NewContract("F")
        ' OINS1 and OINS2 take the first and second card passed to MergeCards, here the replaced
        ' card 501 and the new card 502.
        Dim dir As String = TestSession.TemplateFolders("Echange.doc", "Echange de $[OINS1.internalSN] par $[OINS2.internalSN] au contrat $[OCTR.ContractID]")
        Sql("INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN) VALUES (501, 'CLOC1', 'Client', 'LOC1', 'Location mensuelle', 'SN-OLD'), (502, 'CLOC1', 'Client', 'LOC1', 'Location mensuelle', 'SN-NEW')")
        ' Only the new card 502 is on contract 1, and the document still names contract 1.
        Sql("INSERT INTO CTR1 (ContractID, Line, InsID, ItemCode, InternalSN) VALUES (1, 0, 502, 'LOC1', 'SN-NEW')")
        MergeCards("Av_Ech", 501, 502)
        Dim made() As String = Directory.GetFiles(Path.Combine(dir, "docs"), "Av_Ech_CLOC1*.doc")
        Assert.Equal(1, made.Length)
        Using wd = WordprocessingDocument.Open(made(0), False)
            Assert.Equal("Echange de SN-OLD par SN-NEW au contrat 1", wd.MainDocumentPart.Document.Body.InnerText)
        End Using
    End Sub

End Class
