Imports Xunit
Imports LorriNo
Imports SAPbouiCOM
Imports LocaOne

' The wizards that end or change the life of a contract or a card: prolong, end of a one-off
' rental, return request, destruction and buy-back. Each runs from its menu on data made here.
<Collection("CompanyDb")>
Public Class EndJobsTests

    ''' <summary>
    ''' Runs a statement that returns nothing on the company database connection. The fixtures use
    ''' it to seed rows and to alter them directly, without going through the business objects.
    ''' </summary>
    Private Shared Sub Sql(ByVal pSql As String)
        SAPbobsCOM.CompanyDb.Execute(SAPbobsCOM.CompanyDb.Connection, pSql)
    End Sub

    ''' <summary>
    ''' Returns the first value of a query as a string, through SBOTools.GetSelect. Every assertion
    ''' below therefore compares text. Dates are formatted with CONVERT style 112, so a stored
    ''' 31/12/2026 reads "20261231". Several queries glue two values with ' ' so that one assertion
    ''' checks both, as in "T 1".
    ''' </summary>
    Private Shared Function Val(ByVal pSql As String) As String
        Return CStr(SBOTools.GetSelect(pSql))
    End Function

    ' Company with the parameters the wizards need (delink group, internal customer), an internal
    ' agency, customer C001 and the serial-managed item ITM.
    Private Shared Sub OpenCompany()
        ' Every test calls OpenCompany before anything else, so each one starts from a freshly
        ' opened session and then adds these rows.
        TestSession.Open()
        ' CINT is the internal customer named by U_ClientInt below. Company-fleet cards are
        ' created on CINT, and the end of a one-off rental moves its cards back to CINT.
        Sql("INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('C001','Client 1','C'), ('CINT','Interne','C')")
        ' Both UPDATEs on the parameters assume a row with Code '1' already exists. If it is
        ' missing, the UPDATE changes nothing and the wizards run without these parameters.
        Sql("UPDATE [@IXVINOR_LocaOne_Params] SET U_GrpDelnk=100, U_ClientInt='CINT' WHERE Code='1'")
        ' ITM is serial-managed, so each card carries its own serial number. Its item group, 100,
        ' is the same value as U_GrpDelnk set just above.
        Sql("INSERT INTO OITM (ItemCode, ItemName, ManSerNum, ItmsGrpCod) VALUES ('ITM','Nacelle','Y',100)")
        ' AG1 is the agency typed into the company-fleet destruction and the contract-end wizards.
        ' Their tests then read it back from the card's U_IXVINOR_AgenceInt.
        Sql("INSERT INTO [@IXVINOR_AgencesInt] (Code, Name) VALUES ('AG1','Agence 1')")
        ' CHANT is the active extension motive used by the LLD prolongation test. Its code is what
        ' ends up on the card and on the quotation line.
        Sql("INSERT INTO [@IXVINOR_LocaOne_MotPrl] (Code, Name, U_Actif) VALUES ('CHANT','Chantier prolongé','Y')")
        ' Activity 1 of type "Contrat", subject "Prolongation"; activity 2, subject "Restitution".
        Sql("INSERT INTO OCLT (Code, Name) VALUES (1,'Contrat')")
        ' Subject 1 (Prolongation) and subject 2 (Restitution) back the two activities below.
        Sql("INSERT INTO OCLS (Code, Name) VALUES (1,'Prolongation'), (2,'Restitution')")
        ' Both activities are open and belong to C001. Wizards that ask for an activity get "1"
        ' (prolongation, company-fleet destruction) or "2" (return requests) typed into tClgCode.
        Sql("INSERT INTO OCLG (ClgCode, CardCode, CntctSbjct, CntctType, Closed) VALUES (1,'C001',1,1,'N'), (2,'C001',2,1,'N')")
    End Sub

    ' An equipment card of customer pCard, serial pSN; returns its insID.
    Private Shared Function Card(ByVal pCard As String, ByVal pSN As String, Optional ByVal pStatutFin As String = "") As Integer
        ' The card is created through the business object rather than by SQL. Add must return 0 or
        ' the test fails at once.
        Dim oCus As SAPbobsCOM.CustomerEquipmentCards = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
        oCus.CustomerCode = pCard
        oCus.ItemCode = "ITM"
        oCus.InternalSerialNum = pSN
        ' Company-fleet cards pass "4", and financed cards for buy-back pass "1". Buy-back turns
        ' "1" into "4", and its cancellation restores "1".
        oCus.UserFields.Fields.Item("U_STATUT_FIN").Value = pStatutFin
        Assert.Equal(0, oCus.Add())
        ' Reads back the highest insID as the new card's id. This relies on nothing else adding a
        ' card between Add and this query.
        Return CInt(Val("SELECT MAX(insID) FROM OINS"))
    End Function

    ' An active rental contract (U_TypeLoc pTypeLoc) of customer pCard on the cards pIns, 01/01/2026 to
    ' 31/12/2026; returns its id.
    Private Shared Function Contract(ByVal pCard As String, ByVal pTypeLoc As String, ByVal ParamArray pIns() As Integer) As Integer
        ' The next id is the highest ContractID plus one. On an empty table COALESCE turns NULL
        ' into 0, so the first contract gets id 1 and the next gets 2.
        Dim lId As Integer = CInt(Val("SELECT COALESCE(MAX(ContractID),0)+1 FROM OCTR"))
        ' Status 'A' makes the contract active from 20260101 to 20261231. U_IXVINOR_FININIT and
        ' U_IXVINOR_FINCTR both start equal to EndDate, which lets the cancellation tests check
        ' that FINCTR is back to 20261231.
        Sql("INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, StartDate, EndDate, Status, CntrcType, SrvcType, U_TypeLoc, U_IXVINOR_FININIT, U_IXVINOR_FINCTR) VALUES (" & lId & ",'" & pCard & "','Client','20260101','20261231','A','S','R','" & pTypeLoc & "','20261231','20261231')")
        For i As Integer = 0 To pIns.Length - 1
            ' Adds one CTR1 line per card, numbered from 0 in the order the cards were passed.
            ' Item and serial are copied from the card row. An insID with no OINS row inserts no
            ' line.
            Sql("INSERT INTO CTR1 (ContractID, Line, InsID, ItemCode, InternalSN, StartDate, EndDate) SELECT " & lId & "," & i & ", insID, itemCode, internalSN, '20260101', '20261231' FROM OINS WHERE insID=" & pIns(i))
        Next
        Return lId
    End Function

    ' The contract's extension row and its model quotation (DocNum 500 + contract id, one line).
    Private Shared Sub ModelQuotation(ByVal pCtr As Integer)
        ' The quotation's DocEntry equals the contract id, and its DocNum is 500 plus that id.
        ' Contract 1 therefore gets DocEntry 1 and DocNum 501.
        Sql("INSERT INTO OQUT (DocEntry, DocNum, ObjType, DocDate, CardCode, CardName, DocStatus) VALUES (" & pCtr & "," & (500 + pCtr) & ",23,'20260101','C001','Client 1','O')")
        ' The quotation's single line (LineNum 0) is the row the LLD test reads back for the
        ' extension motive, through DocEntry equal to the contract id.
        Sql("INSERT INTO QUT1 (DocEntry, LineNum, ItemCode, Quantity, Price) VALUES (" & pCtr & ",0,'ITM',1,100)")
        ' Keyed by the contract id as text, with U_NumDevis holding the quotation's DocNum (for
        ' example '501'). The split test compares this field between the two contracts.
        Sql("INSERT INTO [@IXVINOR_ContratService] (Code, Name, U_NumDevis, U_FrequQte, U_FrequUnite) VALUES ('" & pCtr & "','" & pCtr & "','" & (500 + pCtr) & "','1','M')")
    End Sub

    ''' <summary>
    ''' Takes whatever form is active right after the menu runs. This assumes the menu opens its
    ''' wizard at once and leaves it in front.
    ''' </summary>
    Private Shared Function Wizard(ByVal pMenu As String) As Form
        SBOTools.SBOapp.ActivateMenuItem(pMenu)
        Return SBOTools.SBOapp.Forms.ActiveForm
    End Function

    ' Selects the grid row holding pKey in its first column, by a click in the row (by its header
    ' where the wizard leaves the selection to the client).
    Private Shared Sub Pick(ByVal pForm As Form, ByVal pGrid As String, ByVal pKey As Integer, Optional ByVal pHeader As Boolean = False)
        ' The grid comes from the form's item; its DataTable holds the rows compared below.
        Dim oGrid As Grid = pForm.Items.Item(pGrid).Specific
        For i As Integer = 0 To oGrid.Rows.Count - 1
            ' Compares the key as an integer against column 0. That column therefore holds the
            ' contract id or the insID, depending on the wizard.
            If CInt(oGrid.DataTable.GetValue(0, i)) = pKey Then
                ' A normal pick clicks column 1 rather than column 0. With pHeader, it clicks the
                ' row header instead.
                Host.ClickCell(pForm, pGrid, If(pHeader, "RowsHeader", oGrid.Columns.Item(1).UniqueID), i)
                ' Stops at the first matching row, so only one row is clicked even if the key
                ' appears twice.
                Exit Sub
            End If
        Next
        ' Throws when no row matches, so the test fails here rather than going on with nothing
        ' selected.
        Throw New Exception(pKey & " not listed in " & pGrid)
    End Sub

    ' The company-fleet destruction wizard destroys the card pIns, at agency AG1.
    Private Shared Sub DestroyCompanyCard(ByVal pIns As Integer)
        Dim oForm As Form = Wizard("IXVINOR_LocaOne_AssDest")
        ' Activity 1 is the open "Contrat" activity seeded by OpenCompany.
        Host.Type(oForm, "tClgCode", "1")
        ' The first pane lists cards, keyed by insID.
        Pick(oForm, "gSelection", pIns)
        ' Moves on to the pane where the date and agency are typed.
        oForm.Items.Item("bSuivant").Click()
        ' 15/12/2026 falls before the contract's end, 31/12/2026.
        Host.Type(oForm, "Date", "2026-12-15")
        Host.Type(oForm, "cAgenceInt", "AG1")
        ' The answers are queued before the click because the click raises the prompts that
        ' consume them, in this order. The frozen-contract test queues only one, since its wizard
        ' stops after the first prompt.
        Host.QueueAnswer(1) : Host.QueueAnswer(2)
        oForm.Items.Item("bSuivant").Click()
    End Sub

    <Fact>
    Public Sub Destruction_ParcSociete_terminates_the_card_at_the_internal_customer()
        OpenCompany()
        Dim lIns As Integer = Card("CINT", "SN-D1", "4")
        Contract("CINT", "L", lIns)
        DestroyCompanyCard(lIns)
        ' The card is terminated ("T").
        Assert.Equal("T", Val("SELECT status FROM OINS WHERE insID=" & lIns))
        Assert.Equal("AG1", Val("SELECT U_IXVINOR_AgenceInt FROM OINS WHERE insID=" & lIns))
        ' Company-fleet destruction records a card event of nature 8; the customer-fleet
        ' destruction further down records 13.
        Assert.Equal("8", Val("SELECT U_Nature FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_insID=" & lIns))
        ' No contract line is left for the card, so destruction takes it off its contract.
        Assert.Equal("0", Val("SELECT COUNT(*) FROM CTR1 WHERE InsID=" & lIns))
    End Sub

    ' The card is active again, without its agency, and back on its contract.
    <Fact>
    Public Sub Destruction_ParcSociete_is_cancelled_and_the_card_back_on_its_contract()
        OpenCompany()
        Dim lIns As Integer = Card("CINT", "SN-D5", "4")
        Dim lCtr As Integer = Contract("CINT", "L", lIns)
        DestroyCompanyCard(lIns)
        ' The cancellation runs right after the wizard, so it acts on the destruction just made.
        ' The four checks below mirror the four effects asserted in the test above.
        TestSession.Annuler()
        Assert.Equal("A", Val("SELECT status FROM OINS WHERE insID=" & lIns))
        ' COALESCE makes a NULL agency and an empty one both read as "".
        Assert.Equal("", Val("SELECT COALESCE(U_IXVINOR_AgenceInt,'') FROM OINS WHERE insID=" & lIns))
        ' The card's line is back under the same contract id.
        Assert.Equal(lCtr.ToString, Val("SELECT ContractID FROM CTR1 WHERE InsID=" & lIns))
        ' The card event is kept and flagged U_Annule rather than deleted.
        Assert.Equal("Y", Val("SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_insID=" & lIns))
    End Sub

    ' The extension wizard pMenu extends the whole contract pCtr to pDate, with the motive pMotif.
    Private Shared Sub Prolong(ByVal pMenu As String, ByVal pCtr As Integer, ByVal pDate As String, Optional ByVal pMotif As String = "")
        Dim oForm As Form = Wizard(pMenu)
        ' Activity 1 again, the open "Contrat" activity.
        Host.Type(oForm, "tClgCode", "1")
        ' The first pane of the extension wizards lists contracts, keyed by contract id.
        Pick(oForm, "gSelection", pCtr)
        oForm.Items.Item("bSuivant").Click()
        Host.Type(oForm, "Date", pDate)
        ' The motive field is typed only when one is given. The CE and service-call tests extend
        ' without a motive.
        If pMotif <> "" Then Host.Type(oForm, "cMotif", pMotif)
        Host.QueueAnswer(1) : Host.QueueAnswer(2)
        oForm.Items.Item("bSuivant").Click()
    End Sub

    <Fact>
    Public Sub Prolongation_LLD_sets_the_end_date_and_motive()
        OpenCompany()
        Dim lIns As Integer = Card("C001", "SN-P1")
        Dim lCtr As Integer = Contract("C001", "L", lIns)
        ModelQuotation(lCtr)
        Prolong("IXVINOR_LocaOne_AssProl", lCtr, "2027-06-30", "CHANT")
        ' EndDate moves from 20261231 to 20270630.
        Assert.Equal("20270630", Val("SELECT CONVERT(varchar(8), EndDate, 112) FROM OCTR WHERE ContractID=" & lCtr))
        Assert.Equal("-", Val("SELECT U_IXVINOR_SUIVIREN FROM OCTR WHERE ContractID=" & lCtr))
        ' The motive is copied both onto the card and onto the model quotation's line created by
        ' ModelQuotation.
        Assert.Equal("CHANT", Val("SELECT U_IXVINOR_MotifPrl FROM OINS WHERE insID=" & lIns))
        Assert.Equal("CHANT", Val("SELECT U_IXVINOR_LOCAONE_MOTPR FROM QUT1 WHERE DocEntry=" & lCtr))
        ' The extension records a contract event of nature 10.
        Assert.Equal("10", Val("SELECT U_Nature FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=" & lCtr))
    End Sub

    <Fact>
    Public Sub Prolongation_CE_sets_the_end_date()
        OpenCompany()
        Dim lIns As Integer = Card("C001", "SN-P4")
        Dim lCtr As Integer = Contract("C001", "E", lIns)
        ModelQuotation(lCtr)
        ' The CE extension runs from its own menu.
        Dim oForm As Form = Wizard("IXVINOR_LocaOne_cePrl")
        ' The form type is checked so that the test proves this menu opens the CE wizard and not
        ' the LLD one.
        Assert.Equal("IXVINOR_FAssPRLE", oForm.TypeEx)
        Host.Type(oForm, "tClgCode", "1")
        Pick(oForm, "gSelection", lCtr)
        oForm.Items.Item("bSuivant").Click()
        ' No motive is typed for CE; the date alone moves EndDate to 20270331.
        Host.Type(oForm, "Date", "2027-03-31")
        Host.QueueAnswer(1) : Host.QueueAnswer(2)
        oForm.Items.Item("bSuivant").Click()
        Assert.Equal("20270331", Val("SELECT CONVERT(varchar(8), EndDate, 112) FROM OCTR WHERE ContractID=" & lCtr))
        Assert.Equal("10", Val("SELECT U_Nature FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=" & lCtr))
    End Sub

    <Fact>
    Public Sub Prolongation_LLD_is_cancelled_and_the_contract_ends_as_before()
        OpenCompany()
        Dim lCtr As Integer = Contract("C001", "L", Card("C001", "SN-P6"))
        ModelQuotation(lCtr)
        Prolong("IXVINOR_LocaOne_AssProl", lCtr, "2027-06-30", "CHANT")
        TestSession.Annuler()
        ' After cancellation all three end dates are back to 20261231: the header,
        ' U_IXVINOR_FINCTR and the card's line.
        Assert.Equal("20261231", Val("SELECT CONVERT(varchar(8), EndDate, 112) FROM OCTR WHERE ContractID=" & lCtr))
        Assert.Equal("20261231", Val("SELECT CONVERT(varchar(8), U_IXVINOR_FINCTR, 112) FROM OCTR WHERE ContractID=" & lCtr))
        Assert.Equal("20261231", Val("SELECT CONVERT(varchar(8), EndDate, 112) FROM CTR1 WHERE ContractID=" & lCtr))
        Assert.Equal("Y", Val("SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=" & lCtr))
        ' Cancelling the LLD extension flags its row of type '150'; the CE extension uses '160',
        ' buy-back '200' and customer-fleet destruction '190'.
        Assert.Equal("Y", Val("SELECT U_Annule FROM [@IXVINOR_DataAnnulation] WHERE U_Type='150'"))
    End Sub

    <Fact>
    Public Sub Prolongation_cancellation_is_refused_when_a_service_call_exists_on_the_contract()
        OpenCompany()
        Dim lCtr As Integer = Contract("C001", "L", Card("C001", "SN-P10"))
        ModelQuotation(lCtr)
        Prolong("IXVINOR_LocaOne_AssProl", lCtr, "2027-06-30")
        ' The service call is added after the extension and before the cancellation, so only the
        ' cancellation meets it.
        TestSession.ServiceCall("C001", lCtr)
        TestSession.Annuler()
        ' The refusal is read from the last status-bar text.
        Assert.Equal("ProlongationLD_Annulation : Validation impossible, il existe un appel de service sur ce contrat", Host.LastStatus)
        ' The extended end date 20270630 stays in place.
        Assert.Equal("20270630", Val("SELECT CONVERT(varchar(8), EndDate, 112) FROM OCTR WHERE ContractID=" & lCtr))
        ' COALESCE makes a missing flag read "N", so the test passes whether the flag was never
        ' set or set to N.
        Assert.Equal("N", Val("SELECT COALESCE(U_Annule,'N') FROM [@IXVINOR_DataAnnulation] WHERE U_Type='150'"))
    End Sub

    <Fact>
    Public Sub Prolongation_CE_is_cancelled_and_the_contract_ends_as_before()
        OpenCompany()
        Dim lCtr As Integer = Contract("C001", "E", Card("C001", "SN-P7"))
        ModelQuotation(lCtr)
        Prolong("IXVINOR_LocaOne_cePrl", lCtr, "2027-03-31")
        TestSession.Annuler()
        Assert.Equal("20261231", Val("SELECT CONVERT(varchar(8), EndDate, 112) FROM OCTR WHERE ContractID=" & lCtr))
        Assert.Equal("Y", Val("SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=" & lCtr))
        Assert.Equal("Y", Val("SELECT U_Annule FROM [@IXVINOR_DataAnnulation] WHERE U_Type='160'"))
    End Sub

    ' The one-off rental is extended, then its delivery note opens with the contract and its period.
    <Fact>
    Public Sub Prolongation_LP_offers_the_delivery_note_of_the_period()
        OpenCompany()
        ' Series 61 for object 15 is the numbering series that U_SoucheP points to. The delivery
        ' note form must show it in its series combo.
        Sql("INSERT INTO NNM1 (ObjectCode, Series, SeriesName) VALUES ('15', 61, 'BLLOCP')")
        Sql("UPDATE [@IXVINOR_LocaOne_Params] SET U_SoucheP='61', U_ArtLocP='ITM' WHERE Code='1'")
        Dim lIns As Integer = Card("C001", "SN-P5")
        ' The contract is typed "C". No model quotation is made, and this wizard asks for no
        ' activity.
        Dim lCtr As Integer = Contract("C001", "C", lIns)
        Dim oForm As Form = Wizard("IXVINOR_LocaOne_AssPrlC")
        Pick(oForm, "gSelection", lCtr)
        oForm.Items.Item("bSuivant").Click()
        Host.Type(oForm, "Date", "2027-01-31")
        ' The answers differ from Prolong's 1 then 2. With these, a delivery note form is expected
        ' to be open afterwards, and the checks below read it.
        Host.QueueAnswer(1) : Host.QueueAnswer(1)
        oForm.Items.Item("bSuivant").Click()
        Assert.Equal("20270131", Val("SELECT CONVERT(varchar(8), EndDate, 112) FROM OCTR WHERE ContractID=" & lCtr))
        ' Form type 140, first instance, is the delivery note; item 88 is read as its series
        ' combo.
        Dim oBL As Form = SBOTools.SBOapp.Forms.GetFormByTypeAndCount(140, 1)
        Assert.Equal("61", CType(oBL.Items.Item("88").Specific, ComboBox).Selected.Value)
        ' The user-fields form is found under type -140 with the same TypeCount as the delivery
        ' note it belongs to.
        Dim oUDF As Form = SBOTools.SBOapp.Forms.GetFormByTypeAndCount(-140, oBL.TypeCount)
        Assert.Equal(lCtr.ToString, CType(oUDF.Items.Item("U_IXVINOR_ContractID").Specific, EditText).Value)
        ' The period runs from the contract's start, 20260101, to the new end, 20270131.
        Assert.Equal("20260101", CType(oUDF.Items.Item("U_IXVINOR_DebPer").Specific, EditText).Value)
        Assert.Equal("20270131", CType(oUDF.Items.Item("U_IXVINOR_FinPer").Specific, EditText).Value)
        Dim m As Matrix = oBL.Items.Item("38").Specific
        ' Reads cell (column c, row r) of the lines matrix as edit text. Rows are counted from 1
        ' here.
        Dim Cell As Func(Of String, Integer, String) = Function(c, r) CType(m.Columns.Item(c).Cells.Item(r).Specific, EditText).Value
        ' Joined into one assertion so a mismatch shows all four cells together. Row 1 carries
        ' item ITM with serial SN-P5. Row 2 carries item "-" with the text "Nacelle n°SN-P5",
        ' built from the item name and serial.
        Assert.Equal("ITM SN-P5 / - Nacelle n°SN-P5", Cell("1", 1) & " " & Cell("U_IXVINOR_SERIAL", 1) & " / " & Cell("1", 2) & " " & Cell("3", 2))
    End Sub

    ' Of the cards of contract pCtr, only pIns is extended, to 30/06/2027.
    Private Shared Sub ProlongOneCard(ByVal pCtr As Integer, ByVal pIns As Integer)
        Dim oForm As Form = Wizard("IXVINOR_LocaOne_AssProl")
        Host.Type(oForm, "tClgCode", "1")
        Pick(oForm, "gSelection", pCtr)
        oForm.Items.Item("bSuivant").Click()
        ' Picks by the row header on the card grid gSelFE, keyed by insID. Per the test's comment,
        ' the card left selected is the one extended.
        Pick(oForm, "gSelFE", pIns, True)
        Host.Type(oForm, "Date", "2027-06-30")
        ' Three answers are queued here, one more than a whole-contract extension.
        Host.QueueAnswer(1) : Host.QueueAnswer(1) : Host.QueueAnswer(2)
        oForm.Items.Item("bSuivant").Click()
    End Sub

    ' Only the card left selected is extended: it moves to a contract split from the original one,
    ' and each contract gets its own copy of the model quotation.
    <Fact>
    Public Sub Prolongation_of_some_cards_splits_the_contract()
        OpenCompany()
        ' Series 41 for object 23 is what U_Souche points to when the wizard makes the copy of the
        ' model quotation for the split contract.
        Sql("INSERT INTO NNM1 (ObjectCode, Series, SeriesName) VALUES ('23', 41, 'DM')")
        Sql("UPDATE [@IXVINOR_LocaOne_Params] SET U_Souche='41' WHERE Code='1'")
        Dim lIns1 As Integer = Card("C001", "SN-P2")
        Dim lIns2 As Integer = Card("C001", "SN-P3")
        Dim lCtr As Integer = Contract("C001", "L", lIns1, lIns2)
        ModelQuotation(lCtr)
        ' Only the second card is extended.
        ProlongOneCard(lCtr, lIns2)
        ' The card's line now names the new contract. The id stays a string because Val returns
        ' one, which is why lCtr is compared through ToString.
        Dim lNew As String = Val("SELECT ContractID FROM CTR1 WHERE InsID=" & lIns2)
        Assert.NotEqual(lCtr.ToString, lNew)
        Assert.Equal("20270630", Val("SELECT CONVERT(varchar(8), EndDate, 112) FROM OCTR WHERE ContractID=" & lNew))
        Assert.Equal("20261231", Val("SELECT CONVERT(varchar(8), EndDate, 112) FROM OCTR WHERE ContractID=" & lCtr))
        Assert.Equal(lCtr.ToString, Val("SELECT ContractID FROM CTR1 WHERE InsID=" & lIns1))
        ' Each contract's row names a different quotation number, so the split contract does not
        ' share the original quotation.
        Assert.NotEqual(Val("SELECT U_NumDevis FROM [@IXVINOR_ContratService] WHERE Code='" & lCtr & "'"), Val("SELECT U_NumDevis FROM [@IXVINOR_ContratService] WHERE Code='" & lNew & "'"))
        ' The user then updates the two quotations the wizard left open, as it asks.
        For i As Integer = 1 To 2
            ' The two quotation forms are found by type 149, instances 1 and 2.
            Dim q As Form = SBOTools.SBOapp.Forms.GetFormByTypeAndCount(149, i)
            ' Field 14 is filled in, then button 1 is clicked to update each quotation.
            Host.Type(q, "14", "Prolongation")
            q.Items.Item("1").Click()
        Next
        ' Reverse().Take(2) picks the two most recently added entries of colFormsDevis. All of
        ' them must report Updated.
        Assert.True(frmDevis.colFormsDevis.Cast(Of frmDevis).Reverse().Take(2).All(Function(d) d.Updated))
    End Sub

    ' The split contract is terminated and its card goes back to the original contract.
    <Fact>
    Public Sub Prolongation_of_some_cards_is_cancelled_and_the_split_contract_removed()
        OpenCompany()
        Sql("INSERT INTO NNM1 (ObjectCode, Series, SeriesName) VALUES ('23', 41, 'DM')")
        Sql("UPDATE [@IXVINOR_LocaOne_Params] SET U_Souche='41' WHERE Code='1'")
        Dim lIns2 As Integer = Card("C001", "SN-P9")
        Dim lCtr As Integer = Contract("C001", "L", Card("C001", "SN-P8"), lIns2)
        ModelQuotation(lCtr)
        ProlongOneCard(lCtr, lIns2)
        ' lNew is read before the cancellation. Afterwards the card's line is back on lCtr, as
        ' asserted below, and this query would return lCtr instead.
        Dim lNew As String = Val("SELECT ContractID FROM CTR1 WHERE InsID=" & lIns2)
        TestSession.Annuler()
        ' The split contract is terminated ("T") rather than deleted.
        Assert.Equal("T", Val("SELECT Status FROM OCTR WHERE ContractID=" & lNew))
        ' Both cards are on the original contract again.
        Assert.Equal("2", Val("SELECT COUNT(*) FROM CTR1 WHERE ContractID=" & lCtr))
        ' The returned line keeps the original end, not the extended one.
        Assert.Equal("20261231", Val("SELECT CONVERT(varchar(8), EndDate, 112) FROM CTR1 WHERE InsID=" & lIns2 & " AND ContractID=" & lCtr))
        Assert.Equal("Y", Val("SELECT U_Annule FROM [@IXVINOR_DataAnnulation] WHERE U_Type='150'"))
    End Sub

    <Fact>
    Public Sub Rachat_marks_the_financed_card_bought_back()
        OpenCompany()
        ' "1" marks the card as financed; BuyBack is declared further down the class.
        Dim lIns As Integer = Card("C001", "SN-R1", "1")
        BuyBack(lIns, "SN-R1")
        ' After buy-back the card carries "4", the same value company-fleet cards are created
        ' with.
        Assert.Equal("4", Val("SELECT U_STATUT_FIN FROM OINS WHERE insID=" & lIns))
        ' The buy-back event has nature 9, and its U_Libelle3 holds 107, the goods receipt's
        ' DocNum.
        Assert.Equal("107", Val("SELECT U_Libelle3 FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_Nature=9 AND U_insID=" & lIns))
    End Sub

    ' The buy-back wizard buys back the financed card pIns (serial pSN) on the goods receipt 107.
    Private Shared Sub BuyBack(ByVal pIns As Integer, ByVal pSN As String)
        ' BuyBackDocuments seeds the goods receipt and leaves the wizard on the documents pane.
        Dim oForm As Form = BuyBackDocuments(pIns, pSN)
        ' Clicks column 2 of row 0, the only row since no invoice was seeded.
        Host.ClickCell(oForm, "gSelDoc", CType(oForm.Items.Item("gSelDoc").Specific, Grid).Columns.Item(2).UniqueID, 0)
        Host.QueueAnswer(1)
        oForm.Items.Item("bSuivant").Click()
    End Sub

    ' The wizard at the pane that lists the documents of the card; with pInvoice, the supplier
    ' invoice 108 of the serial is listed too.
    Private Shared Function BuyBackDocuments(ByVal pIns As Integer, ByVal pSN As String, Optional ByVal pInvoice As Boolean = False) As Form
        ' The goods receipt and invoice use fixed keys (DocEntry 7 and 8), so each test may call
        ' this helper only once.
        Sql("INSERT INTO OPDN (DocEntry, DocNum, ObjType, DocDate, CardCode, CardName) VALUES (7, 107, 20, '20260301', 'F001', 'Financeur')")
        ' The receipt is linked to the card only by the serial in U_IXVINOR_SERIAL, not by insID.
        Sql("INSERT INTO PDN1 (DocEntry, LineNum, ItemCode, Quantity, WhsCode, U_IXVINOR_SERIAL) VALUES (7, 0, 'ITM', 1, '01', '" & pSN & "')")
        If pInvoice Then
            Sql("INSERT INTO OPCH (DocEntry, DocNum, ObjType, DocDate, CardCode, CardName) VALUES (8, 108, 18, '20260302', 'F001', 'Financeur')")
            Sql("INSERT INTO PCH1 (DocEntry, LineNum, ItemCode, Quantity, WhsCode, U_IXVINOR_SERIAL) VALUES (8, 0, 'ITM', 1, '01', '" & pSN & "')")
        End If
        Dim oForm As Form = Wizard("IXVINOR_LocaOne_AssRach")
        Pick(oForm, "gSelection", pIns)
        oForm.Items.Item("bSuivant").Click()
        ' Expects one listed document, or two when the invoice on the same serial is added.
        Assert.Equal(If(pInvoice, 2, 1), CType(oForm.Items.Item("gSelDoc").Specific, Grid).Rows.Count)
        Return oForm
    End Function

    ' The link of a delivery note ("BL") listed opens the goods receipt it names, that of a
    ' supplier invoice ("FA") the invoice.
    <Fact>
    Public Sub Rachat_opens_the_goods_receipt_or_supplier_invoice_of_a_listed_document()
        OpenCompany()
        Dim oForm As Form = BuyBackDocuments(Card("C001", "SN-R3", "1"), "SN-R3", True)
        Dim oGrid As Grid = oForm.Items.Item("gSelDoc").Specific
        For i As Integer = 0 To 1
            ' Presses the "#" link of row i; the document it opens becomes the active form.
            Host.PressLink(oForm, "gSelDoc", "#", i)
            Dim oDoc As Form = SBOTools.SBOapp.Forms.ActiveForm
            ' Column 1 holds the document kind. The expected form is chosen per row, so the test
            ' does not depend on the order the two rows are listed in.
            Dim lFA As Boolean = CStr(oGrid.DataTable.GetValue(1, i)) = "FA"
            ' "FA" must open form 141 on document 108, and "BL" form 143 on receipt 107; item 8 is
            ' read as the document number.
            Assert.Equal(If(lFA, "141 108", "143 107"), oDoc.TypeEx & " " & CType(oDoc.Items.Item("8").Specific, EditText).Value)
            ' Item 4 shows the supplier F001 on both documents.
            Assert.Equal("F001", CType(oDoc.Items.Item("4").Specific, EditText).Value)
        Next
    End Sub

    <Fact>
    Public Sub Rachat_is_cancelled_and_the_card_financed_again()
        OpenCompany()
        Dim lIns As Integer = Card("C001", "SN-R2", "1")
        BuyBack(lIns, "SN-R2")
        TestSession.Annuler()
        ' The financed status "1" is restored.
        Assert.Equal("1", Val("SELECT U_STATUT_FIN FROM OINS WHERE insID=" & lIns))
        Assert.Equal("Y", Val("SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_Nature=9 AND U_insID=" & lIns))
        Assert.Equal("Y", Val("SELECT U_Annule FROM [@IXVINOR_DataAnnulation] WHERE U_Type='200'"))
    End Sub

    ' The return of card pIns is asked for by card, for 20/12/2026.
    Private Shared Sub RestitutionCarte(ByVal pIns As Integer)
        Dim oForm As Form = Wizard("IXVINOR_LocaOne_AssREST")
        ' Activity 2 is the "Restitution" activity.
        Host.Type(oForm, "tClgCode", "2")
        ' "E" selects by card, so gSelection is keyed by insID and the date is typed on the same
        ' pane, with no Next click.
        Host.Type(oForm, "cTypeSelec", "E")
        Pick(oForm, "gSelection", pIns)
        Host.Type(oForm, "RestDate", "2026-12-20")
        Host.Type(oForm, "RestInfos", "Fin de chantier")
        ' A single answer is enough for the return request.
        Host.QueueAnswer(1)
        oForm.Items.Item("bSuivant").Click()
    End Sub

    ' The return of card pIns of contract pCtr is asked for by contract, for 20/12/2026; with
    ' pNoneFirst, Terminer is pressed first with every card unselected (Ctrl+click).
    Private Shared Sub RestitutionContrat(ByVal pCtr As Integer, ByVal pIns As Integer, Optional ByVal pNoneFirst As Boolean = False)
        Dim oForm As Form = Wizard("IXVINOR_LocaOne_AssREST")
        Host.Type(oForm, "tClgCode", "2")
        ' By contract, the first pane is keyed by contract id.
        Pick(oForm, "gSelection", pCtr)
        oForm.Items.Item("bSuivant").Click()
        ' The card grid gSelFe sits on pane 2, which must be reached before the cards are clicked.
        Assert.Equal(2, oForm.PaneLevel)
        If pNoneFirst Then
            For i As Integer = 0 To CType(oForm.Items.Item("gSelFe").Specific, Grid).Rows.Count - 1
                ' A Ctrl+click on every row toggles each card off, leaving none selected for the
                ' refused Terminer that follows.
                Host.ClickCell(oForm, "gSelFe", "Code Article", i, BoModifiersEnum.mt_CTRL)
            Next
            oForm.Items.Item("bSuivant").Click()
        End If
        ' A plain click then selects only pIns; the other card stays unselected and is not asked
        ' back.
        Pick(oForm, "gSelFe", pIns)
        Host.Type(oForm, "RestDate", "2026-12-20")
        Host.QueueAnswer(1)
        oForm.Items.Item("bSuivant").Click()
    End Sub

    <Fact>
    Public Sub DemandeRestitution_by_card_marks_the_card_for_return()
        OpenCompany()
        Dim lIns As Integer = Card("C001", "SN-S1")
        Dim lCtr As Integer = Contract("C001", "L", lIns)
        RestitutionCarte(lIns)
        ' The card is flagged for return, with the text typed in RestInfos.
        Assert.Equal("Y", Val("SELECT U_IXVINOR_DmdRestitu FROM OINS WHERE insID=" & lIns))
        Assert.Equal("Fin de chantier", Val("SELECT U_IXVINOR_RestInfos FROM OINS WHERE insID=" & lIns))
        ' The card event of nature 12 keeps the contract the card was on.
        Assert.Equal(lCtr.ToString, Val("SELECT U_ContractID FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_Nature=12 AND U_insID=" & lIns))
    End Sub

    ' A card whose return was never asked (no flag at all) is listed too.
    <Fact>
    Public Sub DemandeRestitution_by_card_lists_a_card_without_a_return_flag()
        OpenCompany()
        Dim lIns As Integer = Card("C001", "SN-S7")
        Contract("C001", "L", lIns)
        ' Forces the flag to NULL so the listing is tested on a card that carries neither "Y" nor
        ' "N".
        Sql("UPDATE OINS SET U_IXVINOR_DmdRestitu=NULL WHERE insID=" & lIns)
        RestitutionCarte(lIns)
        Assert.Equal("Y", Val("SELECT U_IXVINOR_DmdRestitu FROM OINS WHERE insID=" & lIns))
    End Sub

    <Fact>
    Public Sub DemandeRestitution_by_card_is_cancelled_and_the_card_is_no_longer_asked_back()
        OpenCompany()
        Dim lIns As Integer = Card("C001", "SN-S4")
        Contract("C001", "L", lIns)
        RestitutionCarte(lIns)
        TestSession.Annuler()
        ' Flag and text are joined into one value. "N" proves the flag is back to N and the text
        ' is empty or NULL; a kept text would give "NFin de chantier".
        Assert.Equal("N", Val("SELECT U_IXVINOR_DmdRestitu || COALESCE(U_IXVINOR_RestInfos,'') FROM OINS WHERE insID=" & lIns))
        Assert.Equal("Y", Val("SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_Nature=12 AND U_insID=" & lIns))
        ' There is no type filter because the return request is the only cancellable action in
        ' this test.
        Assert.Equal("Y", Val("SELECT U_Annule FROM [@IXVINOR_DataAnnulation]"))
    End Sub

    ' By contract, the cards left unselected on the second pane are not asked back: a partial return.
    ' With none selected, Terminer is refused and writes nothing.
    <Fact>
    Public Sub DemandeRestitution_by_contract_asks_back_the_selected_cards()
        OpenCompany()
        Dim lIns1 As Integer = Card("C001", "SN-S2")
        Dim lIns2 As Integer = Card("C001", "SN-S3")
        Dim lCtr As Integer = Contract("C001", "L", lIns1, lIns2)
        RestitutionContrat(lCtr, lIns2, True)
        ' The first Terminer, pressed with no card selected, shows this message.
        Assert.Contains("Veuillez sélectionner au moins une fiche équipement à restituter", Host.Messages)
        ' One contract event and one cancellation row in total, so the refused Terminer wrote
        ' neither and only the second one did.
        Assert.Equal("1 1", Val("SELECT (SELECT COUNT(*) FROM [@IXVINOR_LOCAONE_EVTCS]) || ' ' || COUNT(*) FROM [@IXVINOR_DataAnnulation]"))
        Assert.Equal("Y", Val("SELECT U_IXVINOR_DmdRestitu FROM OINS WHERE insID=" & lIns2))
        ' The card left unselected keeps "N".
        Assert.Equal("N", Val("SELECT U_IXVINOR_DmdRestitu FROM OINS WHERE insID=" & lIns1))
        ' One card of two is asked back, so the contract event is labelled a partial return.
        Assert.Equal("Restitution partielle", Val("SELECT U_Libelle1 FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_Nature=12 AND U_ContractID=" & lCtr))
    End Sub

    <Fact>
    Public Sub DemandeRestitution_by_contract_is_cancelled_and_its_events_are_marked_cancelled()
        OpenCompany()
        Dim lIns1 As Integer = Card("C001", "SN-S5")
        Dim lIns2 As Integer = Card("C001", "SN-S6")
        Dim lCtr As Integer = Contract("C001", "L", lIns1, lIns2)
        RestitutionContrat(lCtr, lIns2)
        TestSession.Annuler()
        Assert.Equal("N", Val("SELECT U_IXVINOR_DmdRestitu FROM OINS WHERE insID=" & lIns2))
        ' Both the contract event and the card event are flagged U_Annule.
        Assert.Equal("Y Y", Val("SELECT (SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=" & lCtr & ") || ' ' || U_Annule FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_insID=" & lIns2))
    End Sub

    ' The one-off rental of the cards pIns ends on 10/12/2026 at agency AG1, its delivery note asked for;
    ' returns the contract id.
    Private Shared Function FinContrat(ByVal ParamArray pIns() As Integer) As Integer
        ' Same series and rental item as the one-off extension. They must be set before the
        ' wizard, which opens its delivery note on them.
        Sql("INSERT INTO NNM1 (ObjectCode, Series, SeriesName) VALUES ('15', 61, 'BLLOCP')")
        Sql("UPDATE [@IXVINOR_LocaOne_Params] SET U_SoucheP='61', U_ArtLocP='ITM' WHERE Code='1'")
        ' The contract is typed "P", and the cards are passed on as the ParamArray.
        Dim lCtr As Integer = Contract("C001", "P", pIns)
        Dim oForm As Form = Wizard("IXVINOR_LocaOne_AssFinC")
        ' This wizard asks for no activity and has no Next click before the date and agency.
        Pick(oForm, "gSelection", lCtr)
        Host.Type(oForm, "Date", "2026-12-10")
        Host.Type(oForm, "cAgenceInt", "AG1")
        Host.QueueAnswer(1) : Host.QueueAnswer(1)
        oForm.Items.Item("bSuivant").Click()
        Return lCtr
    End Function

    ' The one-off rental ends: its cards go back to the internal customer and agency, the contract is
    ' terminated and the delivery note opens on the series of the one-off rentals.
    <Fact>
    Public Sub FinContrat_returns_the_cards_and_terminates_the_contract()
        OpenCompany()
        Dim lIns As Integer = Card("C001", "SN-F1")
        Dim lCtr As Integer = FinContrat(lIns)
        ' The card moves to the internal customer named by U_ClientInt.
        Assert.Equal("CINT", Val("SELECT customer FROM OINS WHERE insID=" & lIns))
        Assert.Equal("AG1", Val("SELECT U_IXVINOR_AgenceInt FROM OINS WHERE insID=" & lIns))
        Assert.Equal("T", Val("SELECT Status FROM OCTR WHERE ContractID=" & lCtr))
        ' The contract ends on the chosen 20261210, before its planned 20261231.
        Assert.Equal("20261210", Val("SELECT CONVERT(varchar(8), EndDate, 112) FROM OCTR WHERE ContractID=" & lCtr))
        ' Ending the contract records a contract event of nature 7.
        Assert.Equal("7", Val("SELECT U_Nature FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=" & lCtr))
        Dim oBL As Form = SBOTools.SBOapp.Forms.GetFormByTypeAndCount(140, 1)
        Assert.Equal("61", CType(oBL.Items.Item("88").Specific, ComboBox).Selected.Value)
        ' The user-fields form is found under type -140 with the delivery note's TypeCount; it
        ' names the ended contract.
        Assert.Equal(lCtr.ToString, CType(SBOTools.SBOapp.Forms.GetFormByTypeAndCount(-140, oBL.TypeCount).Items.Item("U_IXVINOR_ContractID").Specific, EditText).Value)
        ' Per card, its rental item and serial, then a "-" line whose text the program types in.
        Dim m As Matrix = oBL.Items.Item("38").Specific
        Dim Cell As Func(Of String, Integer, String) = Function(c, r) CType(m.Columns.Item(c).Cells.Item(r).Specific, EditText).Value
        ' Same two-row layout as the one-off extension: item and serial, then the "-" line with
        ' the item name and serial.
        Assert.Equal("ITM SN-F1 / - Nacelle n°SN-F1", Cell("1", 1) & " " & Cell("U_IXVINOR_SERIAL", 1) & " / " & Cell("1", 2) & " " & Cell("3", 2))
    End Sub

    ' A contract of two cards is ended once: one contract event.
    <Fact>
    Public Sub FinContrat_of_a_contract_with_two_cards_ends_it_once()
        OpenCompany()
        Dim lCtr As Integer = FinContrat(Card("C001", "SN-F4"), Card("C001", "SN-F5"))
        ' "T 1" means terminated with a single contract event, although the contract has two
        ' cards.
        Assert.Equal("T 1", Val("SELECT Status || ' ' || (SELECT COUNT(*) FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=" & lCtr & ") FROM OCTR WHERE ContractID=" & lCtr))
    End Sub

    <Fact>
    Public Sub FinContrat_is_cancelled_and_the_card_goes_back_to_the_active_contract()
        OpenCompany()
        Dim lIns As Integer = Card("C001", "SN-F2")
        Dim lCtr As Integer = FinContrat(lIns)
        TestSession.Annuler()
        ' The trailing space comes from the agency reading as "", so the card is back at C001 with
        ' no agency.
        Assert.Equal("C001 ", Val("SELECT customer || ' ' || COALESCE(U_IXVINOR_AgenceInt,'') FROM OINS WHERE insID=" & lIns))
        ' The contract is active again with its original end date.
        Assert.Equal("A 20261231", Val("SELECT Status || ' ' || CONVERT(varchar(8), EndDate, 112) FROM OCTR WHERE ContractID=" & lCtr))
        ' The card's line is back on the contract.
        Assert.Equal("1", Val("SELECT COUNT(*) FROM CTR1 WHERE ContractID=" & lCtr))
        Assert.Equal("Y Y", Val("SELECT (SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTCS] WHERE U_ContractID=" & lCtr & ") || ' ' || U_Annule FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_insID=" & lIns))
    End Sub

    ' The delivery note the user added from the end wizard is still open: the cancellation
    ' prepares its return.
    <Fact>
    Public Sub FinContrat_cancellation_prepares_the_return_of_its_delivery_note()
        OpenCompany()
        FinContrat(Card("C001", "SN-F3"))
        ' Button 1 of the open delivery note adds it before the cancellation runs; the message
        ' then names it as BL 1.
        SBOTools.SBOapp.Forms.GetFormByTypeAndCount(140, 1).Items.Item("1").Click()
        TestSession.Annuler()
        Assert.Contains("L'assistant de fin de contrat avait généré le BL 1." & vbLf & "LocaOne a généré un bon de retour correspondant qu'il vous reste à valider apres l'avoir vérifié.", Host.Messages)
        ' Form type 180, first instance, is the prepared return, on customer C001.
        Dim oRetour As Form = SBOTools.SBOapp.Forms.GetFormByTypeAndCount(180, 1)
        Assert.Equal("C001", CType(oRetour.Items.Item("4").Specific, EditText).Value)
    End Sub

    <Fact>
    Public Sub Destruction_ParcClient_terminates_the_card_of_the_customer()
        OpenCompany()
        Dim lIns As Integer = Card("C001", "SN-D2")
        ' DestroyCustomerCard is declared further down; it needs no contract.
        DestroyCustomerCard(lIns)
        Assert.Equal("T", Val("SELECT status FROM OINS WHERE insID=" & lIns))
        ' Unlike the contract end, the card stays with its customer.
        Assert.Equal("C001", Val("SELECT customer FROM OINS WHERE insID=" & lIns))
        ' Customer-fleet destruction records nature 13, while company-fleet destruction records 8.
        Assert.Equal("13", Val("SELECT U_Nature FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_insID=" & lIns))
    End Sub

    ' The customer-fleet destruction wizard destroys the card pIns.
    Private Shared Sub DestroyCustomerCard(ByVal pIns As Integer)
        ' This wizard asks for neither an activity nor an agency.
        Dim oForm As Form = Wizard("IXVINOR_LocaOne_pcDes")
        Pick(oForm, "gSelection", pIns)
        oForm.Items.Item("bSuivant").Click()
        Host.Type(oForm, "Date", "2026-12-15")
        Host.QueueAnswer(1) : Host.QueueAnswer(2)
        oForm.Items.Item("bSuivant").Click()
    End Sub

    <Fact>
    Public Sub Destruction_ParcClient_is_cancelled_and_the_card_active_again()
        OpenCompany()
        Dim lIns As Integer = Card("C001", "SN-D6")
        DestroyCustomerCard(lIns)
        TestSession.Annuler()
        Assert.Equal("A", Val("SELECT status FROM OINS WHERE insID=" & lIns))
        Assert.Equal("Y", Val("SELECT U_Annule FROM [@IXVINOR_LOCAONE_EVTFE] WHERE U_insID=" & lIns))
        ' Type '190' marks the cancelled customer-fleet destruction.
        Assert.Equal("Y", Val("SELECT U_Annule FROM [@IXVINOR_DataAnnulation] WHERE U_Type='190'"))
    End Sub

    ' The destruction's document, attached to the card beside the file it had; the cancellation
    ' takes that document off and keeps the former file.
    <Fact>
    Public Sub Destruction_document_is_attached_to_the_card_then_removed_by_the_cancellation()
        OpenCompany()
        TestSession.MergeFunctions()
        ' Returns a folder whose "modeles" subfolder holds a Destruction.doc template with a merge
        ' field on the card's serial.
        Dim dir As String = TestSession.TemplateFolders("Destruction.doc", "Destruction de $[OINS.internalSN]")
        Dim lIns As Integer = Card("C001", "SN-D7")
        Dim oAtc As SAPbobsCOM.Attachments2 = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oAttachments2)
        ' The attachment's source is the template folder; the file is named Destruction with
        ' extension doc.
        oAtc.Lines.FileName = "Destruction" : oAtc.Lines.FileExtension = "doc" : oAtc.Lines.SourcePath = IO.Path.Combine(dir, "modeles")
        Assert.Equal(0, oAtc.Add())
        ' GetNewObjectKey returns the attachment just added. Storing it in AtcEntry gives the card
        ' its existing file before the wizard runs.
        Sql("UPDATE OINS SET AtcEntry=" & SBOTools.SBOcomp.GetNewObjectKey() & " WHERE insID=" & lIns)
        Dim oForm As Form = Wizard("IXVINOR_LocaOne_pcDes")
        Pick(oForm, "gSelection", lIns)
        oForm.Items.Item("bSuivant").Click()
        Host.Type(oForm, "Date", "2026-12-15")
        ' Answers 1 then 1, unlike DestroyCustomerCard's 1 then 2. With these, a file-selection
        ' form becomes active afterwards.
        Host.QueueAnswer(1) : Host.QueueAnswer(1)
        oForm.Items.Item("bSuivant").Click()
        Dim sel As Form = SBOTools.SBOapp.Forms.ActiveForm
        ' Row 1 of the "Fichier" column is chosen, then bOk confirms it.
        Host.ClickCell(sel, "Matrix", "Fichier", 1)
        sel.Items.Item("bOk").Click()
        ' Lists the file names of the card's attachment entry, joined by commas.
        Dim lFiles As String = "SELECT group_concat(FileName) FROM ATC1 WHERE AbsEntry=(SELECT AtcEntry FROM OINS WHERE insID=" & lIns & ")"
        ' The former file comes first, then the new one. Only its "Av_Destruction_" prefix is
        ' fixed.
        Assert.StartsWith("Destruction,Av_Destruction_", Val(lFiles))
        TestSession.Annuler()
        ' Only the former file remains after cancellation.
        Assert.Equal("Destruction", Val(lFiles))
    End Sub

    <Fact>
    Public Sub Destruction_is_refused_for_a_frozen_contract()
        OpenCompany()
        Dim lIns As Integer = Card("CINT", "SN-D3", "4")
        ' The contract is set to frozen ("F") right after being created; its id is used inline.
        Sql("UPDATE OCTR SET Status='F' WHERE ContractID=" & Contract("CINT", "L", lIns))
        Dim oForm As Form = Wizard("IXVINOR_LocaOne_AssDest")
        Host.Type(oForm, "tClgCode", "1")
        Pick(oForm, "gSelection", lIns)
        oForm.Items.Item("bSuivant").Click()
        Host.Type(oForm, "Date", "2026-12-15")
        Host.Type(oForm, "cAgenceInt", "AG1")
        ' Only one answer is queued because the wizard stops at the refusal.
        Host.QueueAnswer(1)
        oForm.Items.Item("bSuivant").Click()
        ' Only the last message is checked, and only for the words "contrat gelé".
        Assert.Contains("contrat gelé", Host.Messages.Last())
        ' The card is still active, so the refusal wrote nothing to it.
        Assert.Equal("A", Val("SELECT status FROM OINS WHERE insID=" & lIns))
    End Sub

    <Fact>
    Public Sub Destruction_is_refused_for_an_open_service_call()
        OpenCompany()
        Dim lIns As Integer = Card("C001", "SN-D4")
        ' Adds a service call row of status -3 on the card itself, not on a contract.
        Sql("INSERT INTO OSCL (callID, customer, insID, status) VALUES (1,'C001'," & lIns & ",-3)")
        Dim oForm As Form = Wizard("IXVINOR_LocaOne_pcDes")
        Pick(oForm, "gSelection", lIns)
        oForm.Items.Item("bSuivant").Click()
        Host.Type(oForm, "Date", "2026-12-15")
        Host.QueueAnswer(1)
        oForm.Items.Item("bSuivant").Click()
        ' The refusal text must match in full, and the card stays active ("A").
        Assert.Equal("Validation impossible, un appel de service existe sur cette FE", Host.Messages.Last())
        Assert.Equal("A", Val("SELECT status FROM OINS WHERE insID=" & lIns))
    End Sub

End Class
