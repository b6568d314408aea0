Imports Xunit
Imports LorriNo
Imports SAPbouiCOM
Imports LocaOne

' The contract jobs (transfer, freeze, unfreeze, termination, exchange), run from their menu
' entries through their wizards on an active rental contract that the test builds: two cards,
' a model quotation named by the contract's extension row.
<Collection("CompanyDb")>
Public Class TransferJobsTests

    ''' <summary>
    ''' Key of the rental contract the constructor creates. Every contract assertion filters on it,
    ''' and the amendment test also expects it to be 1, both in the output file name and in the
    ''' filled text.
    ''' </summary>
    Private ContractID As Integer
    ''' <summary>
    ''' Keys of the cards for SN1 and SN2, as returned by AddFE. Both cards start under customer
    ''' C001 and on the contract's two lines.
    ''' </summary>
    Private FE1 As Integer
    Private FE2 As Integer
    ''' <summary>
    ''' Number of the model quotation, stored in the contract's extension row. The termination tests
    ''' check that this quotation is closed, and that cancelling the termination points the row at a
    ''' different, open quotation.
    ''' </summary>
    Private DocNum As String

    ''' <summary>
    ''' xUnit builds a new instance for each fact, so this setup runs before every test. The order
    ''' matters: the partners exist before the group update reaches them, the item exists before the
    ''' cards, and the cards exist before the contract lines that name their serial numbers.
    ''' </summary>
    Public Sub New()
        TestSession.Open()
        ' Row '1' of the parameters gets group 100 and customer CINT. The freeze tests expect the
        ' contract and its cards to end up under CINT, the value written here.
        SAPbobsCOM.CompanyDb.Execute(SAPbobsCOM.CompanyDb.Connection, "UPDATE [@IXVINOR_LOCAONE_PARAMS] SET U_GrpDelnk=100, U_ClientInt='CINT' WHERE Code='1'")
        AddBP("C001", "Client A")
        AddBP("C002", "Client B")
        AddBP("CINT", "Client interne")
        ' The group row is inserted after the partners, and the UPDATE below has no WHERE clause,
        ' so all three partners land in group 100, the group written into the parameters above.
        SAPbobsCOM.CompanyDb.Execute(SAPbobsCOM.CompanyDb.Connection, "INSERT INTO OCRG (GroupCode, GroupName) VALUES (100, 'Clients')")
        SAPbobsCOM.CompanyDb.Execute(SAPbobsCOM.CompanyDb.Connection, "UPDATE OCRD SET GroupCode=100")
        Dim oItem As SAPbobsCOM.Items = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
        ' Serial-number management is turned on so that cards and contract lines can refer to SN1,
        ' SN2 and, later, SN3 and SN4.
        oItem.ItemCode = "LOC1" : oItem.ItemName = "Photocopieur" : oItem.ManageSerialNumbers = SAPbobsCOM.BoYesNoEnum.tYES
        ' The DI API returns 0 from Add on success, so each Assert.Equal(0, …Add()) stops the
        ' setup at the first object that fails to be created.
        Assert.Equal(0, oItem.Add())
        FE1 = AddFE("SN1")
        FE2 = AddFE("SN2")
        Dim oCS As SAPbobsCOM.ServiceContracts = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        oCS.CustomerCode = "C001"
        ' The contract runs from six months back to thirty months ahead. The cancellation tests
        ' compare EndDate with Today.AddMonths(30) to show that this original end date comes back.
        oCS.StartDate = Today.AddMonths(-6) : oCS.EndDate = Today.AddMonths(30)
        oCS.Description = "Location photocopieurs"
        ' Set to 'L' here. The maintenance tests overwrite it with 'E' by SQL before they open
        ' their own menus.
        oCS.UserFields.Fields.Item("U_TypeLoc").Value = "L"
        oCS.Lines.ItemCode = "LOC1" : oCS.Lines.InternalSerialNum = "SN1"
        ' The first line is filled in place, Lines.Add appends a second one, and the next
        ' assignments fill that second line. One Add of the contract then saves both, giving the
        ' two CTR1 rows the tests count.
        oCS.Lines.Add()
        oCS.Lines.ItemCode = "LOC1" : oCS.Lines.InternalSerialNum = "SN2"
        Assert.Equal(0, oCS.Add())
        ' GetNewObjectKey returns the key of the object added last, here the contract, so it must
        ' be read before any other Add.
        ContractID = CInt(SBOTools.SBOcomp.GetNewObjectKey())
        ' The model quotation of the contract, named by its extension row.
        Dim oDM As SAPbobsCOM.Documents = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
        ' The quotation is for the same customer: one line of LOC1 at quantity 1 and price 100.
        oDM.CardCode = "C001" : oDM.DocDate = Today : oDM.DocDueDate = Today
        oDM.Lines.ItemCode = "LOC1" : oDM.Lines.Quantity = 1 : oDM.Lines.UnitPrice = 100
        Assert.Equal(0, oDM.Add())
        ' Takes the highest DocNum in OQUT, which is this quotation as long as no higher-numbered
        ' quotation exists in the database.
        DocNum = Scalar("SELECT MAX(DocNum) FROM OQUT").ToString
        Dim oExt As SAPbobsCOM.UserTable = SBOTools.SBOcomp.UserTables.Item("IXVINOR_ContratService")
        ' The extension row is keyed by the contract id in both Code and Name. The
        ' termination-cancellation test reads U_NumDevis back by Code.
        oExt.Code = ContractID.ToString : oExt.Name = ContractID.ToString
        oExt.UserFields.Fields.Item("U_NumDevis").Value = DocNum
        Assert.Equal(0, oExt.Add())
    End Sub

    ''' <summary>
    ''' Adds a business partner with only a code and a name, and fails the test if Add does not
    ''' return 0.
    ''' </summary>
    Private Sub AddBP(ByVal pCode As String, ByVal pName As String)
        Dim oBP As SAPbobsCOM.BusinessPartners = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
        oBP.CardCode = pCode : oBP.CardName = pName
        Assert.Equal(0, oBP.Add())
    End Sub

    ''' <summary>
    ''' Adds a card of item LOC1 with the given serial number and returns its key. The customer is
    ''' always C001, whichever test calls it, including for SN3 and SN4.
    ''' </summary>
    Private Function AddFE(ByVal pSN As String) As Integer
        Dim oFE As SAPbobsCOM.CustomerEquipmentCards = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
        oFE.CustomerCode = "C001" : oFE.ItemCode = "LOC1" : oFE.InternalSerialNum = pSN
        Assert.Equal(0, oFE.Add())
        Return CInt(SBOTools.SBOcomp.GetNewObjectKey())
    End Function

    ''' <summary>
    ''' Returns the first column of the first row of a raw query. The boxed value keeps the
    ''' provider's type, so callers compare counts and integer columns against Long values such as
    ''' 2L or CLng(FE1); a boxed Integer 2 would not equal a Long 2.
    ''' </summary>
    Private Function Scalar(ByVal pSql As String) As Object
        Return SAPbobsCOM.CompanyDb.Query(SAPbobsCOM.CompanyDb.Connection, pSql).Rows(0)(0)
    End Function

    ' An activity of the given subject, as each wizard asks for one before it moves on.
    Private Function Activity(ByVal pSujet As String) As String
        Dim cmd As Data.Common.DbCommand = SAPbobsCOM.CompanyDb.Connection.CreateCommand()
        ' Each INSERT … SELECT over an aggregate yields exactly one row, even on an empty table,
        ' where COALESCE turns the missing maximum into 0. With both tables empty, the subject
        ' gets Code 1 and the activity gets ClgCode 1 for C001. The activity's subject is the
        ' highest OCLS code, the one just inserted.
        cmd.CommandText = "INSERT INTO OCLS (Code, Name) SELECT COALESCE(MAX(Code),0)+1, @s FROM OCLS; INSERT INTO OCLG (ClgCode, CardCode, CntctSbjct) SELECT COALESCE(MAX(ClgCode),0)+1, 'C001', (SELECT MAX(Code) FROM OCLS) FROM OCLG"
        Dim p As Data.Common.DbParameter = cmd.CreateParameter()
        ' The subject text goes in as a bound parameter rather than being spliced into the SQL
        ' string.
        p.ParameterName = "@s" : p.Value = pSujet
        cmd.Parameters.Add(p)
        cmd.ExecuteNonQuery()
        ' Reads back the highest ClgCode, which is the activity just inserted, as text to type
        ' into the wizard's tClgCode field.
        Return Scalar("SELECT MAX(ClgCode) FROM OCLG").ToString
    End Function

    ' Runs a menu entry and returns the wizard it opens, its first grid row selected and the
    ' activity of its subject given.
    Private Function OpenWizard(ByVal pMenu As String, ByVal pSujet As String) As Form
        ' The menu must leave the wizard as the active form, since the next line picks it up from
        ' Forms.ActiveForm.
        SBOTools.SBOapp.ActivateMenuItem(pMenu)
        Dim oForm As Form = SBOTools.SBOapp.Forms.ActiveForm
        Host.Type(oForm, "tClgCode", Activity(pSujet))
        ' Only row 0 is clicked, so each caller relies on the test contract being the first row
        ' the grid lists.
        Host.ClickCell(oForm, "gSelection", "Contrat", 0)
        Return oForm
    End Function

    ' A site of customer C002, where the contract moves.
    Private Sub AddSite()
        ' Creates site CH1, named "Chantier B", for C002. FinishTransfer types that name by
        ' default, and the refusal test types a name that has no row here. Degel, TransferContract
        ' and CardPane3 each call this once per test.
        Dim oSite As SAPbobsCOM.UserTable = SBOTools.SBOcomp.UserTables.Item("IXVINOR_Chantiers")
        oSite.Code = "CH1" : oSite.Name = "CH1"
        oSite.UserFields.Fields.Item("U_Nom").Value = "Chantier B"
        oSite.UserFields.Fields.Item("U_CodeCli").Value = "C002"
        oSite.UserFields.Fields.Item("U_Ville").Value = "Lyon"
        Assert.Equal(0, oSite.Add())
    End Sub

    ' The contract frozen through the Gel wizard.
    Private Sub Gel()
        Dim oForm As Form = OpenWizard("IXVINOR_LocaOne_AssGel", "Gel")
        ' The first click leaves the selection pane. The answers are queued before the second
        ' click so they are in place when it asks. Gel queues 1 then 2, while GelAvenant queues 1
        ' then 1 and afterwards handles a separate selection form.
        oForm.Items.Item("bSuivant").Click()
        Host.QueueAnswer(1) : Host.QueueAnswer(2)
        oForm.Items.Item("bSuivant").Click()
    End Sub

    <Fact>
    Public Sub Gel_freezes_the_contract_and_moves_it_with_its_cards_to_the_internal_customer()
        Gel()
        ' After the freeze the test expects status 'F' and customer CINT, the parameter set in the
        ' constructor. Both cards are under CINT, the contract still has its two lines, and an
        ' event row of nature 3 exists.
        Assert.Equal("F", Scalar("SELECT Status FROM OCTR WHERE ContractID=" & ContractID))
        Assert.Equal("CINT", Scalar("SELECT CstmrCode FROM OCTR WHERE ContractID=" & ContractID))
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM OINS WHERE customer='CINT'"))
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM CTR1 WHERE ContractID=" & ContractID))
        Assert.Equal(3L, Scalar("SELECT U_Nature FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=" & ContractID))
    End Sub

    ' The contract frozen through the Gel wizard, with the amendment asked for at its end.
    Private Sub GelAvenant()
        TestSession.MergeFunctions()
        ' The amendment names the machines: the cards of an item group "A…".
        SAPbobsCOM.CompanyDb.Execute(SAPbobsCOM.CompanyDb.Connection, "INSERT INTO OITB (ItmsGrpCod, ItmsGrpNam) VALUES (101, 'Appareils'); UPDATE OITM SET ItmsGrpCod=101")
        Dim oForm As Form = OpenWizard("IXVINOR_LocaOne_AssGel", "Gel")
        oForm.Items.Item("bSuivant").Click()
        ' The second answer is 1 here, where Gel gives 2. After this click the active form is no
        ' longer the wizard.
        Host.QueueAnswer(1) : Host.QueueAnswer(1)
        oForm.Items.Item("bSuivant").Click()
        ' Read from Forms.ActiveForm after the click, so this is the form the click opened, not
        ' the wizard itself.
        Dim sel As Form = SBOTools.SBOapp.Forms.ActiveForm
        ' Row 1 of the Fichier column is picked, then bOk confirms the choice.
        Host.ClickCell(sel, "Matrix", "Fichier", 1)
        sel.Items.Item("bOk").Click()
    End Sub

    ' The freeze's amendment, asked for at its end: the template chosen is filled for each machine
    ' and attached to the contract beside the document it had; the freeze's cancellation takes the
    ' amendments off and keeps that document.
    <Fact>
    Public Sub Gel_amendment_is_filled_and_attached_then_removed_by_the_cancellation()
        ' TemplateFolders returns the root folder. The template carries three placeholders. Below,
        ' dir\modeles is the attachment's source path and dir\docs is searched for the filled
        ' output.
        Dim dir As String = TestSession.TemplateFolders("Gel.doc", "Gel du contrat $[OCTR.ContractID] de $[OCRD.CardName] : $[OINS.internalSN]")
        Dim oAtc As SAPbobsCOM.Attachments2 = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oAttachments2)
        ' Creates an attachment record for Gel.doc in dir\modeles, which the contract gets before
        ' the freeze so that it already has one document.
        oAtc.Lines.FileName = "Gel" : oAtc.Lines.FileExtension = "doc" : oAtc.Lines.SourcePath = IO.Path.Combine(dir, "modeles")
        Assert.Equal(0, oAtc.Add())
        ' There is no WHERE clause, so every contract takes the new attachment entry, read from
        ' GetNewObjectKey right after the attachment's Add.
        SAPbobsCOM.CompanyDb.Execute(SAPbobsCOM.CompanyDb.Connection, "UPDATE OCTR SET AtcEntry=" & SBOTools.SBOcomp.GetNewObjectKey())
        GelAvenant()
        ' Output files carry the customer, the contract and the card key in their names, so FE1's
        ' amendment is found by its prefix. made(0) throws if no file was produced, which fails
        ' the test.
        Dim made() As String = IO.Directory.GetFiles(IO.Path.Combine(dir, "docs"), "Av_Gel_C001_Cnt1_FE" & FE1 & "_*.doc")
        Using wd = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(made(0), False)
            ' Tracing the placeholders for FE1: $[OCTR.ContractID] gives 1, $[OCRD.CardName] gives
            ' Client A and $[OINS.internalSN] gives SN1, so the body reads "Gel du contrat 1 de
            ' Client A : SN1". This check, like the Cnt1 in the pattern, holds only when the
            ' contract key is 1.
            Assert.Equal("Gel du contrat 1 de Client A : SN1", wd.MainDocumentPart.Document.Body.InnerText)
        End Using
        ' The contract's entry has three lines: the Gel document added above plus one amendment
        ' for each of the two cards.
        Assert.Equal(3L, Scalar("SELECT COUNT(*) FROM ATC1 WHERE AbsEntry=(SELECT AtcEntry FROM OCTR WHERE ContractID=" & ContractID & ")"))
        TestSession.Annuler()
        ' group_concat over what is left must give just "Gel": the cancellation removed both
        ' amendments and kept the earlier document. The next check expects status 'A' again.
        Assert.Equal("Gel", Scalar("SELECT group_concat(FileName) FROM ATC1 WHERE AbsEntry=(SELECT AtcEntry FROM OCTR WHERE ContractID=" & ContractID & ")"))
        Assert.Equal("A", Scalar("SELECT Status FROM OCTR WHERE ContractID=" & ContractID))
    End Sub

    ' The cancellation of an amendment that was the contract's only attachment leaves a placeholder,
    ' and overwrites the one that an earlier cancellation left in the attachments folder.
    <Fact>
    Public Sub Gel_amendment_cancelled_overwrites_the_contract_s_placeholder_already_there()
        ' No attachment record is made for the contract here, unlike the test above. The template
        ' body is the plain text "Gel".
        TestSession.TemplateFolders("Gel.doc", "Gel")
        IO.Directory.CreateDirectory(SBOTools.SBOcomp.AttachMentPath)
        ' An empty annulationCS file for this contract is written into the attachment folder ahead
        ' of time. CreateDirectory makes sure the folder exists and does nothing if it is already
        ' there.
        IO.File.WriteAllText(IO.Path.Combine(SBOTools.SBOcomp.AttachMentPath, "annulationCS" & ContractID & ".txt"), "")
        GelAvenant()
        TestSession.Annuler()
        ' After the cancellation, the contract's only attachment line is named annulationCS
        ' followed by the contract id, the same name as the file written beforehand.
        Assert.Equal("annulationCS" & ContractID, Scalar("SELECT group_concat(FileName) FROM ATC1 WHERE AbsEntry=(SELECT AtcEntry FROM OCTR WHERE ContractID=" & ContractID & ")"))
    End Sub

    <Fact>
    Public Sub Gel_is_cancelled_and_the_contract_goes_back_to_its_customer()
        Gel()
        TestSession.Annuler()
        ' Cancelling the freeze restores status 'A' and customer C001 for the contract and both
        ' cards. It keeps the two lines and flags the event row U_Annule 'Y'.
        Assert.Equal("A", Scalar("SELECT Status FROM OCTR WHERE ContractID=" & ContractID))
        Assert.Equal("C001", Scalar("SELECT CstmrCode FROM OCTR WHERE ContractID=" & ContractID))
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM OINS WHERE customer='C001'"))
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM CTR1 WHERE ContractID=" & ContractID))
        Assert.Equal("Y", Scalar("SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=" & ContractID))
    End Sub

    ' The screen no longer lists the cancelled freeze; its type and contract filters narrow the list
    ' to the break that followed.
    <Fact>
    Public Sub Annuler_lists_no_cancelled_operation_and_filters_by_type_and_contract()
        Gel()
        TestSession.Annuler()
        ' The cancelled freeze is the only operation so far, so the grid's DataTable is empty.
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_Annuler")
        Assert.True(CType(SBOTools.SBOapp.Forms.ActiveForm.Items.Item("gSelection").Specific, Grid).DataTable.IsEmpty)
        ' The termination adds a fresh operation for the screen to list when it is opened again.
        Rupture()
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_Annuler")
        Dim oForm As Form = SBOTools.SBOapp.Forms.ActiveForm
        Dim oGrid As Grid = oForm.Items.Item("gSelection").Specific
        ' Joins the Type column of every grid row with commas. An empty grid gives "", and two
        ' rows of type 130 would give "130,130". It is a function so that each call reads the grid
        ' as it stands at that moment.
        Dim Rows As Func(Of String) = Function() String.Join(",", Enumerable.Range(0, oGrid.Rows.Count).Select(Function(i) oGrid.DataTable.GetValue("Type", i).ToString()))
        Assert.Equal("130", Rows())
        ' Typing into cTypeOpe alone changes the rows, with no click of bActualise: 110 leaves
        ' none, and 130 brings the termination back.
        Host.Type(oForm, "cTypeOpe", "110")
        Assert.Equal("", Rows())
        Host.Type(oForm, "cTypeOpe", "130")
        Assert.Equal("130", Rows())
        ' The contract filter is applied through bActualise. Id 999 matches no contract and
        ' empties the grid; the real id lists the termination again.
        Host.Type(oForm, "tContratId", "999")
        oForm.Items.Item("bActualise").Click()
        Assert.Equal("", Rows())
        Host.Type(oForm, "tContratId", ContractID.ToString)
        oForm.Items.Item("bActualise").Click()
        Assert.Equal("130", Rows())
    End Sub

    <Fact>
    Public Sub Gel_cancellation_is_refused_when_a_service_call_was_opened_on_the_contract_since()
        Gel()
        ' The service call is opened under CINT, the contract's customer after the freeze, between
        ' the freeze and its cancellation.
        TestSession.ServiceCall("CINT", ContractID)
        TestSession.Annuler()
        Assert.Contains("Validation impossible, un appel de service existe sur ce contrat", Host.Messages)
        ' The refused cancellation leaves status 'F', and the cancellation record stays at
        ' U_Annule 'N'.
        Assert.Equal("F", Scalar("SELECT Status FROM OCTR WHERE ContractID=" & ContractID))
        Assert.Equal("N", Scalar("SELECT U_Annule FROM [@IXVINOR_DataAnnulation]"))
    End Sub

    <Fact>
    Public Sub Gel_is_refused_when_a_service_call_exists_on_the_contract()
        ' Here the call exists under C001 before the wizard runs.
        TestSession.ServiceCall("C001", ContractID)
        Dim oForm As Form = OpenWizard("IXVINOR_LocaOne_AssGel", "Gel")
        oForm.Items.Item("bSuivant").Click()
        ' A single answer is queued where Gel queues two. After the refusal message, the status is
        ' still 'A'.
        Host.QueueAnswer(1)
        oForm.Items.Item("bSuivant").Click()
        Assert.Contains("Validation impossible, un appel de service existe sur ce contrat", Host.Messages)
        Assert.Equal("A", Scalar("SELECT Status FROM OCTR WHERE ContractID=" & ContractID))
    End Sub

    ' Rupture LLD of the contract, ten days from today.
    Private Sub Rupture()
        Dim oForm As Form = OpenWizard("IXVINOR_LocaOne_AssRup", "Rupture")
        oForm.Items.Item("bSuivant").Click()
        ' The end date is typed ten days ahead, as day, month and four-digit year with no
        ' separators. It goes in after the first click and before the answers for the second.
        Host.Type(oForm, "Date", Today.AddDays(10).ToString("ddMMyyyy"))
        Host.QueueAnswer(1) : Host.QueueAnswer(2) : Host.QueueAnswer(2)
        oForm.Items.Item("bSuivant").Click()
    End Sub

    <Fact>
    Public Sub Rupture_terminates_the_contract_and_closes_its_model_quotation()
        Rupture()
        ' The termination sets status 'T', moves EndDate to the typed date, closes the model
        ' quotation (DocStatus 'C') and writes an event row of nature 5.
        Assert.Equal("T", Scalar("SELECT Status FROM OCTR WHERE ContractID=" & ContractID))
        Assert.Equal(Today.AddDays(10), CDate(Scalar("SELECT EndDate FROM OCTR WHERE ContractID=" & ContractID)))
        Assert.Equal("C", Scalar("SELECT DocStatus FROM OQUT WHERE DocNum=" & DocNum))
        Assert.Equal(5L, Scalar("SELECT U_Nature FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=" & ContractID))
    End Sub

    <Fact>
    Public Sub Rupture_is_cancelled_and_the_contract_runs_again_on_a_new_model_quotation()
        Rupture()
        TestSession.Annuler()
        Assert.Equal("A", Scalar("SELECT Status FROM OCTR WHERE ContractID=" & ContractID))
        ' The end date goes back to the constructor's thirty months.
        Assert.Equal(Today.AddMonths(30), CDate(Scalar("SELECT EndDate FROM OCTR WHERE ContractID=" & ContractID)))
        ' The extension row now names another quotation, which must differ from DocNum and be open
        ' ('O').
        Dim lDevis As Object = Scalar("SELECT U_NumDevis FROM [@IXVINOR_ContratService] WHERE Code='" & ContractID & "'")
        Assert.NotEqual(DocNum, lDevis.ToString)
        Assert.Equal("O", Scalar("SELECT DocStatus FROM OQUT WHERE DocNum=" & lDevis.ToString))
        Assert.Equal("Y", Scalar("SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=" & ContractID))
    End Sub

    ' The contract frozen under the internal customer, then unfrozen to C002's site for two years.
    Private Sub Degel()
        ' The frozen state is written straight into the tables rather than by running Gel, so no
        ' freeze event exists. These UPDATEs have no WHERE clause and touch every contract and
        ' every card.
        SAPbobsCOM.CompanyDb.Execute(SAPbobsCOM.CompanyDb.Connection, "UPDATE OCTR SET Status='F', CstmrCode='CINT'")
        SAPbobsCOM.CompanyDb.Execute(SAPbobsCOM.CompanyDb.Connection, "UPDATE OINS SET customer='CINT'")
        AddSite()
        Dim oForm As Form = OpenWizard("IXVINOR_LocaOne_AssDGel", "Dégel")
        oForm.Items.Item("bSuivant").Click()
        ' The new customer comes from the choose-from-list. Then come the site name of the row
        ' AddSite created and an end date two years ahead.
        Host.ChooseFromList(oForm, "tCardCode", "C002")
        Host.Type(oForm, "tNom", "Chantier B")
        Host.Type(oForm, "DateFIN", Today.AddYears(2).ToString("ddMMyyyy"))
        Host.QueueAnswer(1) : Host.QueueAnswer(2)
        oForm.Items.Item("bSuivant").Click()
    End Sub

    <Fact>
    Public Sub Degel_moves_the_frozen_contract_to_the_new_customer_site_and_end_date()
        Degel()
        ' Unfreezing gives status 'A', customer C002, the typed end date, both cards under C002
        ' and an event row of nature 4.
        Assert.Equal("A", Scalar("SELECT Status FROM OCTR WHERE ContractID=" & ContractID))
        Assert.Equal("C002", Scalar("SELECT CstmrCode FROM OCTR WHERE ContractID=" & ContractID))
        Assert.Equal(Today.AddYears(2), CDate(Scalar("SELECT EndDate FROM OCTR WHERE ContractID=" & ContractID)))
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM OINS WHERE customer='C002'"))
        Assert.Equal(4L, Scalar("SELECT U_Nature FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=" & ContractID))
    End Sub

    <Fact>
    Public Sub Degel_is_cancelled_and_the_contract_is_frozen_again_under_the_internal_customer()
        Degel()
        TestSession.Annuler()
        Assert.Equal("F", Scalar("SELECT Status FROM OCTR WHERE ContractID=" & ContractID))
        Assert.Equal("CINT", Scalar("SELECT CstmrCode FROM OCTR WHERE ContractID=" & ContractID))
        ' The end date expected after the cancellation is the constructor's thirty months, which
        ' the SQL in Degel left untouched.
        Assert.Equal(Today.AddMonths(30), CDate(Scalar("SELECT EndDate FROM OCTR WHERE ContractID=" & ContractID)))
        ' Only FE1's customer is checked here.
        Assert.Equal("CINT", Scalar("SELECT customer FROM OINS WHERE insID=" & FE1))
        Assert.Equal("Y", Scalar("SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=" & ContractID))
    End Sub

    ' The transfer wizard in contract mode, the contract selected, up to its last pane where the
    ' new customer and site are given.
    Private Function TransferContract(ByVal pMenu As String) As Form
        ' The site row must exist before the last pane, where FinishTransfer names it.
        AddSite()
        SBOTools.SBOapp.ActivateMenuItem(pMenu)
        Dim oForm As Form = SBOTools.SBOapp.Forms.ActiveForm
        Host.Type(oForm, "tClgCode", Activity("Transfert"))
        ' cTypeSelec is set to 'C' by value before the row click. CardPane3 leaves this combo
        ' alone and filters by serial number instead.
        CType(oForm.Items.Item("cTypeSelec").Specific, ComboBox).Select("C", BoSearchKey.psk_ByValue)
        Host.ClickCell(oForm, "gSelection", "Contrat", 0)
        ' There is only one click, so the form comes back on the pane after the selection. There,
        ' TransferFirstCard can still pick a card in gSelFe before FinishTransfer moves on.
        oForm.Items.Item("bSuivant").Click()
        Return oForm
    End Function

    ''' <summary>
    ''' Passes the default site name "Chantier B" and hands the same answers array on. A call such
    ''' as FinishTransfer(oForm, 1, 2) binds here, while FinishTransfer(oForm, "Chantier inconnu",
    ''' 1) binds to the overload below.
    ''' </summary>
    Private Sub FinishTransfer(ByVal oForm As Form, ByVal ParamArray pAnswers() As Integer)
        FinishTransfer(oForm, "Chantier B", pAnswers)
    End Sub

    Private Sub FinishTransfer(ByVal oForm As Form, ByVal pSite As String, ByVal ParamArray pAnswers() As Integer)
        ' Contract mode comes back on a pane below 3 and needs one more click. CardPane3 already
        ' stands on pane 3, so the click is skipped there.
        If oForm.PaneLevel < 3 Then oForm.Items.Item("bSuivant").Click()
        Host.ChooseFromList(oForm, "cardCode", "C002")
        Host.Type(oForm, "Nom", pSite)
        ' DepLiv is 69 for every transfer in these tests.
        Host.Type(oForm, "DepLiv", "69")
        ' Answers are queued in the order given, all before the final click, so
        ' FinishTransfer(oForm, 1, 1, 2) queues 1, 1 and 2.
        For Each lAnswer As Integer In pAnswers
            Host.QueueAnswer(lAnswer)
        Next
        oForm.Items.Item("bSuivant").Click()
    End Sub

    <Fact>
    Public Sub Transfert_moves_the_contract_and_its_cards_to_the_new_customer_and_site()
        FinishTransfer(TransferContract("IXVINOR_LocaOne_AssTrf"), 1, 2)
        Assert.Equal("C002", Scalar("SELECT CstmrCode FROM OCTR WHERE ContractID=" & ContractID))
        ' The site name becomes the cards' install location, and the contract keeps its two lines.
        ' An event of nature 2 and exactly one cancellation record are written.
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM OINS WHERE customer='C002' AND instLction='Chantier B'"))
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM CTR1 WHERE ContractID=" & ContractID))
        Assert.Equal(2L, Scalar("SELECT U_Nature FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=" & ContractID))
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM [@IXVINOR_DataAnnulation]"))
    End Sub

    <Fact>
    Public Sub Transfert_is_cancelled_and_the_contract_and_its_cards_go_back_to_their_customer()
        FinishTransfer(TransferContract("IXVINOR_LocaOne_AssTrf"), 1, 2)
        TestSession.Annuler()
        Assert.Equal("C001", Scalar("SELECT CstmrCode FROM OCTR WHERE ContractID=" & ContractID))
        ' After the cancellation the cards are back under C001 with no install location; COALESCE
        ' counts NULL and '' alike.
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM OINS WHERE customer='C001' AND COALESCE(instLction,'')=''"))
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM CTR1 WHERE ContractID=" & ContractID))
        Assert.Equal("Y", Scalar("SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=" & ContractID))
        ' Both the event row and the cancellation record are flagged 'Y'.
        Assert.Equal("Y", Scalar("SELECT U_Annule FROM [@IXVINOR_DataAnnulation]"))
    End Sub

    ' The transfer of the first card only (SN1) of the contract.
    Private Sub TransferFirstCard()
        Dim oForm As Form = TransferContract("IXVINOR_LocaOne_AssTrf")
        ' Only row 0 of gSelFe is picked. Three answers are queued here, one more than for the
        ' whole-contract transfer.
        Host.ClickCell(oForm, "gSelFe", "FE", 0)
        FinishTransfer(oForm, 1, 1, 2)
    End Sub

    <Fact>
    Public Sub Transfert_of_part_of_the_cards_splits_the_contract()
        TransferFirstCard()
        FirstCardSplitOff()
        Assert.Equal("C001", Scalar("SELECT CstmrCode FROM OCTR WHERE ContractID=" & ContractID))
    End Sub

    ' Card SN1 stands alone on a new contract of C002; SN2 stays on the contract, with C001.
    Private Sub FirstCardSplitOff()
        ' The new contract is found through FE1's contract line. It must differ from ContractID
        ' and belong to C002.
        Dim lNewCS As Object = Scalar("SELECT ContractID FROM CTR1 WHERE InsID=" & FE1)
        Assert.NotEqual(CObj(ContractID), CInt(lNewCS))
        Assert.Equal("C002", Scalar("SELECT CstmrCode FROM OCTR WHERE ContractID=" & lNewCS.ToString))
        ' Only the first row is read, so this checks that FE2 is the line returned for the
        ' original contract, compared as a Long.
        Assert.Equal(CLng(FE2), Scalar("SELECT InsID FROM CTR1 WHERE ContractID=" & ContractID))
        Assert.Equal("C001", Scalar("SELECT customer FROM OINS WHERE insID=" & FE2))
    End Sub

    <Fact>
    Public Sub Transfert_of_part_of_the_cards_is_cancelled_and_the_split_contract_removed()
        TransferFirstCard()
        Dim lNewCS As Object = Scalar("SELECT ContractID FROM CTR1 WHERE InsID=" & FE1)
        TestSession.Annuler()
        ' Both cards are back on the original contract, while the split contract is still in OCTR
        ' with status 'T'.
        Assert.Equal(CLng(ContractID), Scalar("SELECT ContractID FROM CTR1 WHERE InsID=" & FE1))
        Assert.Equal(CLng(ContractID), Scalar("SELECT ContractID FROM CTR1 WHERE InsID=" & FE2))
        Assert.Equal("T", Scalar("SELECT Status FROM OCTR WHERE ContractID=" & lNewCS.ToString))
        Assert.Equal("C001", Scalar("SELECT customer FROM OINS WHERE insID=" & FE1))
    End Sub

    ' Card SN1 of the contract replaced by a new card SN3, whose id is returned.
    Private Function Echange() As Integer
        ' The replacing card is created first, and AddFE puts it under C001 like the others.
        Dim FE3 As Integer = AddFE("SN3")
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_AssEch")
        Dim oForm As Form = SBOTools.SBOapp.Forms.ActiveForm
        Host.Type(oForm, "tClgCode", Activity("Echange"))
        ' Each serial number is typed and filtered with its own button before the first row of the
        ' matching grid is clicked.
        Host.Type(oForm, "numserie1", "SN1")
        oForm.Items.Item("bFiltrer1").Click()
        Host.Type(oForm, "numserie2", "SN3")
        oForm.Items.Item("bFiltrer2").Click()
        Host.ClickCell(oForm, "gSel1", "#", 0)
        Host.ClickCell(oForm, "gSel2", "#", 0)
        Host.QueueAnswer(1) : Host.QueueAnswer(2)
        oForm.Items.Item("bSuivant").Click()
        Return FE3
    End Function

    <Fact>
    Public Sub Echange_swaps_the_replaced_and_the_replacing_card_on_the_contract()
        Dim FE3 As Integer = Echange()
        ' After the exchange, SN3 sits on the contract, SN1 has no contract line at all and is
        ' under CINT, and the card event table holds a row of nature 6.
        Assert.Equal(CLng(ContractID), Scalar("SELECT ContractID FROM CTR1 WHERE InsID=" & FE3))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM CTR1 WHERE InsID=" & FE1))
        Assert.Equal("CINT", Scalar("SELECT customer FROM OINS WHERE insID=" & FE1))
        Assert.Equal(6L, Scalar("SELECT U_Nature FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_insID=" & FE1))
    End Sub

    <Fact>
    Public Sub Echange_is_cancelled_and_the_replaced_card_goes_back_on_the_contract()
        Dim FE3 As Integer = Echange()
        TestSession.Annuler()
        ' The cancellation puts SN1 back on the contract, removes SN3's line and returns SN1 to
        ' C001. The flag is read from FE1's card event row.
        Assert.Equal(CLng(ContractID), Scalar("SELECT ContractID FROM CTR1 WHERE InsID=" & FE1))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM CTR1 WHERE InsID=" & FE3))
        Assert.Equal("C001", Scalar("SELECT customer FROM OINS WHERE insID=" & FE1))
        Assert.Equal("Y", Scalar("SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_insID=" & FE1))
    End Sub

    <Fact>
    Public Sub Transfert_CE_moves_the_maintenance_contract_to_the_new_customer()
        ' There is no WHERE clause, so the whole OCTR table becomes 'E' before the ceTrf menu
        ' runs.
        SAPbobsCOM.CompanyDb.Execute(SAPbobsCOM.CompanyDb.Connection, "UPDATE OCTR SET U_TypeLoc='E'")
        FinishTransfer(TransferContract("IXVINOR_LocaOne_ceTrf"), 1, 2)
        Assert.Equal("C002", Scalar("SELECT CstmrCode FROM OCTR WHERE ContractID=" & ContractID))
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM OINS WHERE customer='C002'"))
    End Sub

    ' A warranty contract of C001 on a third card (pFE3), started a month ago for a year, transferred
    ' from today on; returns its number.
    Private Function TransferWarranty(ByRef pFE3 As Integer) As String
        ' The new card's key goes back through ByRef so the caller can check its customer.
        pFE3 = AddFE("SN3")
        Dim oCS As SAPbobsCOM.ServiceContracts = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        oCS.CustomerCode = "C001" : oCS.ServiceType = SAPbobsCOM.BoServiceTypes.st_Warranty
        oCS.StartDate = Today.AddMonths(-1) : oCS.EndDate = Today.AddMonths(11)
        oCS.Lines.ItemCode = "LOC1" : oCS.Lines.InternalSerialNum = "SN3"
        Assert.Equal(0, oCS.Add())
        ' Read straight after the warranty's Add, before anything else is added.
        Dim lGarantie As String = SBOTools.SBOcomp.GetNewObjectKey()
        ' The warranty exists before the menu opens. The start date is typed on the returned pane,
        ' then FinishTransfer advances and queues 1 and 2.
        Dim oForm As Form = TransferContract("IXVINOR_LocaOne_cgTrf")
        Host.Type(oForm, "tDateDeb", Today.ToString("ddMMyyyy"))
        FinishTransfer(oForm, 1, 2)
        Return lGarantie
    End Function

    <Fact>
    Public Sub Transfert_garantie_moves_the_warranty_contract_and_its_card()
        Dim FE3 As Integer
        Dim lGarantie As String = TransferWarranty(FE3)
        ' The warranty changes customer together with its card.
        Assert.Equal("C002", Scalar("SELECT CstmrCode FROM OCTR WHERE ContractID=" & lGarantie))
        Assert.Equal("C002", Scalar("SELECT customer FROM OINS WHERE insID=" & FE3))
    End Sub

    ' A warranty contract of two cards is listed once.
    <Fact>
    Public Sub Transfert_garantie_lists_a_contract_of_two_cards_once()
        AddFE("SN3") : AddFE("SN4")
        Dim oCS As SAPbobsCOM.ServiceContracts = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        oCS.CustomerCode = "C001" : oCS.ServiceType = SAPbobsCOM.BoServiceTypes.st_Warranty
        oCS.StartDate = Today : oCS.EndDate = Today.AddYears(1)
        oCS.Lines.ItemCode = "LOC1" : oCS.Lines.InternalSerialNum = "SN3"
        ' Both lines belong to one warranty contract, built with the same two-line pattern as the
        ' constructor.
        oCS.Lines.Add()
        oCS.Lines.ItemCode = "LOC1" : oCS.Lines.InternalSerialNum = "SN4"
        Assert.Equal(0, oCS.Add())
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_cgTrf")
        Dim oForm As Form = SBOTools.SBOapp.Forms.ActiveForm
        ' No activity is given here; only the selection type is set before the grid is counted.
        CType(oForm.Items.Item("cTypeSelec").Specific, ComboBox).Select("C", BoSearchKey.psk_ByValue)
        ' Only the row count is checked, not which contract the row shows.
        Assert.Equal(1, CType(oForm.Items.Item("gSelection").Specific, Grid).Rows.Count)
    End Sub

    <Fact>
    Public Sub Transfert_CE_is_cancelled_and_the_maintenance_contract_goes_back_to_its_customer()
        SAPbobsCOM.CompanyDb.Execute(SAPbobsCOM.CompanyDb.Connection, "UPDATE OCTR SET U_TypeLoc='E'")
        FinishTransfer(TransferContract("IXVINOR_LocaOne_ceTrf"), 1, 2)
        TestSession.Annuler()
        Assert.Equal("C001", Scalar("SELECT CstmrCode FROM OCTR WHERE ContractID=" & ContractID))
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM OINS WHERE customer='C001'"))
        ' The contract keeps its two lines through the transfer and its cancellation.
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM CTR1 WHERE ContractID=" & ContractID))
    End Sub

    <Fact>
    Public Sub Transfert_garantie_is_cancelled_and_the_warranty_contract_gets_back_its_customer_and_dates()
        Dim FE3 As Integer
        Dim lGarantie As String = TransferWarranty(FE3)
        TestSession.Annuler()
        Assert.Equal("C001", Scalar("SELECT CstmrCode FROM OCTR WHERE ContractID=" & lGarantie))
        ' Both dates come back: a start one month ago and an end eleven months ahead, as set in
        ' TransferWarranty.
        Assert.Equal(Today.AddMonths(-1), CDate(Scalar("SELECT StartDate FROM OCTR WHERE ContractID=" & lGarantie)))
        Assert.Equal(Today.AddMonths(11), CDate(Scalar("SELECT EndDate FROM OCTR WHERE ContractID=" & lGarantie)))
        Assert.Equal("C001", Scalar("SELECT customer FROM OINS WHERE insID=" & FE3))
    End Sub

    <Fact>
    Public Sub Transfert_is_refused_on_a_site_the_new_customer_does_not_have()
        ' "Chantier inconnu" has no row in the site table, and a single answer is queued. The
        ' message is looked for among Host.Messages, and the contract must stay with C001.
        FinishTransfer(TransferContract("IXVINOR_LocaOne_AssTrf"), "Chantier inconnu", 1)
        Assert.Contains("Le chantier et/ou le client n'est pas renseigné. Validation Impossible", Host.Messages)
        Assert.Equal("C001", Scalar("SELECT CstmrCode FROM OCTR WHERE ContractID=" & ContractID))
    End Sub

    ' The transfer wizard in card mode: card SN1 chosen, the empty card pane skipped, moved to
    ' customer C002's site.
    Private Sub TransferCard()
        ' Moves SN1 in card mode with the answers 1 and 2.
        FinishTransfer(CardPane3("IXVINOR_LocaOne_AssTrf", "SN1"), 1, 2)
    End Sub

    ''' <summary>
    ''' Filters the card grid by serial number through bfiltrer, picks row 0 of its FE column and
    ''' clicks once. The assertion that the form then stands on pane 3 is what lets FinishTransfer
    ''' skip its extra click.
    ''' </summary>
    Private Function CardPane3(ByVal pMenu As String, ByVal pSN As String) As Form
        AddSite()
        SBOTools.SBOapp.ActivateMenuItem(pMenu)
        Dim oForm As Form = SBOTools.SBOapp.Forms.ActiveForm
        Host.Type(oForm, "tClgCode", Activity("Transfert"))
        Host.Type(oForm, "numserie", pSN)
        oForm.Items.Item("bfiltrer").Click()
        Host.ClickCell(oForm, "gSelection", "FE", 0)
        oForm.Items.Item("bSuivant").Click()
        Assert.Equal(3, oForm.PaneLevel)
        Return oForm
    End Function

    <Fact>
    Public Sub Transfert_of_a_card_moves_it_alone_on_a_contract_split_from_its_own()
        ' The market of the card and its contract, shown by the wizard, stays with the card.
        SAPbobsCOM.CompanyDb.Execute(SAPbobsCOM.CompanyDb.Connection, "INSERT INTO [@MARCHE] (Code, Name) VALUES ('M1', 'Public'), ('M2', 'Privé'); UPDATE OINS SET U_Marche='M2'; UPDATE OQUT SET U_MARCHE='M2'")
        ' The unchanged market is confirmed.
        FinishTransfer(CardPane3("IXVINOR_LocaOne_AssTrf", "SN1"), 1, 1, 2)
        ' The card keeps market M2 after the move. The split checks then run as for the
        ' contract-mode partial transfer.
        Assert.Equal("M2", Scalar("SELECT U_Marche FROM OINS WHERE insID=" & FE1))
        FirstCardSplitOff()
        Assert.Equal("C002", Scalar("SELECT customer FROM OINS WHERE insID=" & FE1))
    End Sub

    <Fact>
    Public Sub Transfert_of_the_only_card_of_a_contract_moves_the_contract_with_it()
        ' Removing FE2's contract line leaves FE1 as the contract's only card.
        SAPbobsCOM.CompanyDb.Execute(SAPbobsCOM.CompanyDb.Connection, "DELETE FROM CTR1 WHERE InsID=" & FE2)
        TransferCard()
        Assert.Equal(CLng(ContractID), Scalar("SELECT ContractID FROM CTR1 WHERE InsID=" & FE1))
        Assert.Equal("C002", Scalar("SELECT CstmrCode FROM OCTR WHERE ContractID=" & ContractID))
        Assert.Equal("C002", Scalar("SELECT customer FROM OINS WHERE insID=" & FE1))
        ' A single OCTR row means the move created no split contract: the contract itself went to
        ' C002 with its card.
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM OCTR"))
    End Sub

    <Fact>
    Public Sub Transfert_of_a_card_is_cancelled_and_the_card_goes_back_to_its_contract()
        TransferCard()
        ' The split contract's id is read before the cancellation, and its status is checked
        ' afterwards.
        Dim lNewCS As Object = Scalar("SELECT ContractID FROM CTR1 WHERE InsID=" & FE1)
        TestSession.Annuler()
        Assert.Equal(CLng(ContractID), Scalar("SELECT ContractID FROM CTR1 WHERE InsID=" & FE1))
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM CTR1 WHERE ContractID=" & ContractID))
        Assert.Equal("T", Scalar("SELECT Status FROM OCTR WHERE ContractID=" & lNewCS.ToString))
        Assert.Equal("C001", Scalar("SELECT customer FROM OINS WHERE insID=" & FE1))
        Assert.Equal("Y", Scalar("SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_insID=" & FE1))
        Assert.Equal("Y", Scalar("SELECT U_Annule FROM [@IXVINOR_DataAnnulation]"))
    End Sub

    <Fact>
    Public Sub Transfert_of_a_card_is_not_cancelled_once_a_service_call_exists_on_the_card()
        TransferCard()
        ' A service call row is inserted by SQL on FE1 under C002, the card's customer after the
        ' move.
        SAPbobsCOM.CompanyDb.Execute(SAPbobsCOM.CompanyDb.Connection, "INSERT INTO OSCL (callID, customer, insID, status) VALUES (1, 'C002', " & FE1 & ", -3)")
        TestSession.Annuler()
        ' The refusal shows as a status message whose text must match this string in full, and FE1
        ' stays under C002.
        Assert.Contains(Host.StatusMessages, Function(m) m.Text = "TransfertLD_FE_Annulation : Validation impossible, un appel de service existe sur cette FE")
        Assert.Equal("C002", Scalar("SELECT customer FROM OINS WHERE insID=" & FE1))
    End Sub

    <Fact>
    Public Sub Transfert_garantie_of_a_card_is_cancelled_and_the_warranty_gets_its_customer_and_dates_back()
        ' This is the same warranty as in TransferWarranty, but moved in card mode by its serial
        ' number SN3.
        Dim FE3 As Integer = AddFE("SN3")
        Dim oCS As SAPbobsCOM.ServiceContracts = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        oCS.CustomerCode = "C001" : oCS.ServiceType = SAPbobsCOM.BoServiceTypes.st_Warranty
        oCS.StartDate = Today.AddMonths(-1) : oCS.EndDate = Today.AddMonths(11)
        oCS.Lines.ItemCode = "LOC1" : oCS.Lines.InternalSerialNum = "SN3"
        Assert.Equal(0, oCS.Add())
        Dim lGarantie As String = SBOTools.SBOcomp.GetNewObjectKey()
        Dim oForm As Form = CardPane3("IXVINOR_LocaOne_cgTrf", "SN3")
        Host.Type(oForm, "tDateDeb", Today.ToString("ddMMyyyy"))
        FinishTransfer(oForm, 1)
        Assert.Equal("C002", Scalar("SELECT customer FROM OINS WHERE insID=" & FE3))
        ' Before the cancellation, the warranty starts on the typed date.
        Assert.Equal(Today, CDate(Scalar("SELECT StartDate FROM OCTR WHERE ContractID=" & lGarantie)))
        TestSession.Annuler()
        Assert.Equal("C001", Scalar("SELECT CstmrCode FROM OCTR WHERE ContractID=" & lGarantie))
        Assert.Equal("C001", Scalar("SELECT customer FROM OINS WHERE insID=" & FE3))
        Assert.Equal(Today.AddMonths(-1), CDate(Scalar("SELECT StartDate FROM OCTR WHERE ContractID=" & lGarantie)))
        Assert.Equal(Today.AddMonths(11), CDate(Scalar("SELECT EndDate FROM OCTR WHERE ContractID=" & lGarantie)))
        ' Only the first row is read; after the cancellation it must be FE3's line.
        Assert.Equal(CLng(FE3), Scalar("SELECT InsID FROM CTR1 WHERE ContractID=" & lGarantie))
    End Sub

    ' Rupture CE of the contract made a maintenance contract.
    Private Sub RuptureCE()
        ' There is no WHERE clause, so every contract is switched to 'E' before the ceRup menu.
        SAPbobsCOM.CompanyDb.Execute(SAPbobsCOM.CompanyDb.Connection, "UPDATE OCTR SET U_TypeLoc='E'")
        Dim oForm As Form = OpenWizard("IXVINOR_LocaOne_ceRup", "Rupture")
        ' Unlike Rupture, no end date is typed between the two clicks, though three answers are
        ' still queued.
        oForm.Items.Item("bSuivant").Click()
        Host.QueueAnswer(1) : Host.QueueAnswer(2) : Host.QueueAnswer(2)
        oForm.Items.Item("bSuivant").Click()
    End Sub

    <Fact>
    Public Sub Rupture_CE_terminates_the_maintenance_contract()
        RuptureCE()
        Assert.Equal("T", Scalar("SELECT Status FROM OCTR WHERE ContractID=" & ContractID))
    End Sub

    <Fact>
    Public Sub Rupture_CE_is_cancelled_and_the_maintenance_contract_is_active_again()
        RuptureCE()
        TestSession.Annuler()
        Assert.Equal("A", Scalar("SELECT Status FROM OCTR WHERE ContractID=" & ContractID))
        ' The end date is back to the constructor's thirty months, and the cancellation record is
        ' flagged 'Y'.
        Assert.Equal(Today.AddMonths(30), CDate(Scalar("SELECT EndDate FROM OCTR WHERE ContractID=" & ContractID)))
        Assert.Equal("Y", Scalar("SELECT U_Annule FROM [@IXVINOR_DataAnnulation]"))
    End Sub

End Class
