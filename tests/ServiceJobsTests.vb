Imports Xunit
Imports LorriNo
Imports SAPbouiCOM
Imports LocaOne

' The service jobs run from their menus as the user goes through their wizards: Mise en service
' (a contract from a delivery note).
<Collection("CompanyDb")>
Public Class ServiceJobsTests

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
        Sql("UPDATE [@IXVINOR_LOCAONE_PARAMS] SET U_GrpDelnk=100 WHERE Code='1'")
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
        f.Items.Item("bSuivant").Click()
        Host.Type(f, "tNom", "Site A")
        Host.Type(f, "cModeleCon", "LLD36")
        Host.Type(f, "tJourGen", "5")
        Host.Type(f, "cOwner", "0")
        f.Items.Item("bSuivant").Click()
        f.Items.Item("bSuivant").Click()
        If pCommercial <> "" Then Host.Type(f, "cCommercia", pCommercial)
        Host.Type(f, "cAdrLiv", "LIV")
        Host.Type(f, "tDepLiv", "69")
        Host.Type(f, "cModPay", "VIR")
        Host.Type(f, "cCdtPay", "1")
        Assert.Equal("Terminer", CType(f.Items.Item("bSuivant").Specific, Button).Caption)
    End Sub

    <Fact>
    Public Sub MiseEnService_LLD_from_a_delivery_note_makes_the_contract()
        Open()
        Dim f As Form = StartMES()
        FillMES(f, "1")
        ' Confirmed; no amendment, no direct debit authorisation printed.
        Host.QueueAnswer(1)
        Host.QueueAnswer(2)
        Host.QueueAnswer(2)
        f.Items.Item("bSuivant").Click()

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
    Public Sub MiseEnService_refuses_a_delivery_note_already_in_an_active_contract()
        Open()
        Sql("INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, Status, SrvcType, Descriptio) VALUES (5, 'C001', 'Client Un', 'A', 'R', 'Ancien')")
        Sql("INSERT INTO CTR1 (ContractID, Line, InsID, ItemCode, InternalSN) VALUES (5, 0, 10, 'MACH1', 'SN1')")
        Dim f As Form = StartMES()
        Assert.StartsWith("Ce BL contient une ou plusieurs FE déjà associées à un contrat actif", Host.Messages.Last)
        Assert.Contains("MACH1 - SN1 : Contrat 5, Client C001 Client Un (Ancien)", Host.Messages.Last)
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
        Dim f As Form = StartMES()
        FillMES(f, "")
        Host.QueueAnswer(1)
        f.Items.Item("bSuivant").Click()
        Assert.Equal("Veuillez renseigner le commercial à indiquer sur le devis modèle", Host.Messages.Last)
        Assert.Equal("0", Val("SELECT COUNT(*) FROM OCTR"))
    End Sub

End Class
