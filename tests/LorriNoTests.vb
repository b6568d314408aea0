Imports Xunit
Imports LorriNo
Imports SAPbouiCOM

' LorriNo's jobs on the DI and UI stand-ins: each test starts a new company database and client session.
<Collection("CompanyDb")>
Public Class LorriNoTests

    ''' <summary>
    ''' Each test points CompanyDb at a new GUID-named folder and resets both the company and Host,
    ''' so no row, table or form carries over from another test. The connection must succeed; if it
    ''' does not, LastErrorString is the failure message.
    ''' </summary>
    Public Sub New()
        SAPbobsCOM.CompanyDb.DataDir = IO.Path.Combine(IO.Path.GetTempPath(), "lorrino-" & Guid.NewGuid.ToString("N"))
        SAPbobsCOM.CompanyDb.Reset()
        Host.Reset()
        ' With LogInDB off, AddLog does not write to the database. Metadata_is_created_then_found
        ' turns it on only after InitLogTable has created the log table.
        SBOTools.LogInDB = False
        ' clsDocMonitor keeps its own shared SBOcomp. Clearing it means no company object from an
        ' earlier test is reused.
        clsDocMonitor.SBOcomp = Nothing
        Assert.True(SBOTools.Connect("0030002C0030", False), SBOTools.LastErrorString)
    End Sub

    ''' <summary>
    ''' Converts the first value that GetSelect returns with CInt; it is used for COUNT(*) queries.
    ''' </summary>
    Private Shared Function Count(ByVal pSQL As String) As Integer
        Return CInt(SBOTools.GetSelect(pSQL))
    End Function

    <Fact>
    Public Sub Connect_gives_the_session_and_reports_a_failure()
        ' Assert.Same checks identity: after Connect, SBOapp is Host.Application itself and
        ' SBOforms is its Forms collection.
        Assert.Same(Host.Application, SBOTools.SBOapp)
        Assert.Same(SBOTools.SBOapp.Forms, SBOTools.SBOforms)
        Assert.Equal("manager", SBOTools.SBOcomp.UserName)
        ' Once Host.Reset has dropped the client session, connecting with an empty string returns
        ' False and leaves a message in LastErrorString.
        Host.Reset()
        Assert.False(SBOTools.Connect("", False))
        Assert.NotEqual("", SBOTools.LastErrorString)
    End Sub

    <Fact>
    Public Sub Transactions_commit_keeps_and_rollback_drops()
        ' Row 10 is inserted and committed, then row 11 is inserted and rolled back. The select
        ' and the count therefore find only 'gardé'. EndTransaction returns True while a
        ' transaction is open.
        SBOTools.StartTransaction()
        SBOTools.SQLExec("INSERT INTO OUSR (USERID, USER_CODE) VALUES (10, 'gardé')")
        Assert.True(SBOTools.InTransaction)
        Assert.True(SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée"))
        SBOTools.StartTransaction()
        SBOTools.SQLExec("INSERT INTO OUSR (USERID, USER_CODE) VALUES (11, 'annulé')")
        Assert.True(SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, "détail", "Opération annulée"))
        Assert.False(SBOTools.InTransaction)
        Assert.Equal("gardé", SBOTools.GetSelect("SELECT USER_CODE FROM OUSR WHERE USERID IN (10, 11)"))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM OUSR WHERE USERID IN (10, 11)"))
        ' Without an open transaction nothing is ended.
        Assert.False(SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack))
    End Sub

    <Fact>
    Public Sub Metadata_is_created_then_found()
        ' The log table is not found before InitLogTable and is found after it. UDFExists finds
        ' the column Message whether the table is named with "@" or, as for IXVINOR_DocOuverts,
        ' without it.
        Assert.False(SBOTools.UDTExists("IXVINOR_LOG"))
        Assert.True(SBOTools.InitLogTable())
        Assert.True(SBOTools.UDTExists("IXVINOR_LOG"))
        Assert.True(SBOTools.UDFExists("@IXVINOR_LOG", "Message"))
        Assert.False(SBOTools.UDFExists("IXVINOR_LOG", "Absent"))
        Assert.False(SBOTools.IndexExists("IXVINOR_LOG", "ixNiveau"))
        ' CreateIndex returns 0 on success, and IndexExists then finds the new index.
        Assert.Equal(0, SBOTools.CreateIndex("IXVINOR_LOG", "ixNiveau", "Niveau", False))
        Assert.True(SBOTools.IndexExists("IXVINOR_LOG", "ixNiveau"))
        ' The log table then receives the log lines.
        SBOTools.LogInDB = True
        ' Only the level-1 line is stored. The level-6 line writes nothing, which leaves exactly
        ' one row in [@IXVINOR_LOG].
        SBOTools.AddLog("ligne en base", 1)
        SBOTools.AddLog("trop détaillée", 6)
        Assert.Equal("ligne en base", SBOTools.GetSelect("SELECT U_Message FROM [@IXVINOR_LOG]"))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM [@IXVINOR_LOG]"))
    End Sub

    <Fact>
    Public Sub Status_messages_reach_the_status_bar()
        ' Both status calls end at the client's status bar. Host.LastStatus keeps the last text,
        ' and StatusMessages keeps each message with its type.
        SBOTools.SetStatusBarMessage("Ca marche", BoMessageTime.bmt_Short, False)
        Assert.Equal("Ca marche", Host.LastStatus)
        SBOTools.StatusBarSetText("LocaOne initialisé", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Success)
        Assert.Equal(BoStatusBarMessageType.smt_Success, Host.StatusMessages(Host.StatusMessages.Count - 1).Type)
        Assert.Equal("LocaOne initialisé", Host.LastStatus)
    End Sub

    <Fact>
    Public Sub Values_are_read_from_a_loaded_form()
        ' Form fT binds the edit tNom to the user data source Nom. It also holds a Date data
        ' source, the combo cUser and the check box cCoche.
        SBOTools.SBOapp.LoadBatchActions("<Application><forms><action type=""add""><form uid=""fT"" FormType=""T""><datasources><userdatasources><action type=""add""><datasource uid=""Nom"" type=""9"" size=""50""/><datasource uid=""Date"" type=""10""/></action></userdatasources></datasources><items><action type=""add"">" &
            "<item uid=""tNom"" type=""16""><specific><databind databound=""1"" table="""" alias=""Nom""/></specific></item>" &
            "<item uid=""cUser"" type=""113""><specific/></item>" &
            "<item uid=""cCoche"" type=""121""><specific caption=""Coche""/></item></action></items></form></action></forms></Application>")
        Dim lForm As Form = SBOTools.SBOforms.Item("fT")
        ' The combo's valid values are read from OUSR as code and name, so "manager", the
        ' connected user, can be chosen.
        SBOTools.UI.ComboBox.LoadValidValuesByXML("fT", "cUser", "SELECT USER_CODE, U_NAME FROM OUSR", False)
        Host.Type(lForm, "tNom", "Dupont")
        Host.Type(lForm, "cUser", "manager")
        lForm.Items.Item("cCoche").Click()
        ' Typing into tNom reaches the data source Nom through its databind, so the control and
        ' the data source give the same value.
        Assert.Equal("Dupont", SBOTools.GetValEditText("fT", "tNom"))
        Assert.Equal("Dupont", SBOTools.GetValDataSource("fT", "Nom"))
        Assert.Equal("manager", SBOTools.GetValComboBox("fT", "cUser"))
        Assert.True(SBOTools.GetValCheckBox("fT", "cCoche"))
        ' Date2Str and then DStr2Date take 31/01/2024 through the Date data source and back
        ' without change.
        SBOTools.SetValDataSource("fT", "Date", SBOTools.Date2Str(#1/31/2024#), True)
        Assert.Equal(#1/31/2024#, SBOTools.DStr2Date(SBOTools.GetValDataSource("fT", "Date")))
    End Sub

    <Fact>
    Public Sub A_service_contract_is_unlinked_then_relinked()
        ' The backups live as long as the process: the other tests' contracts had the same keys.
        SBOTools.colBackupLinkServiceContract.Clear()
        SBOTools.SQLExec("INSERT INTO OCRD (CardCode, CardName) VALUES ('C1', 'Client 1')")
        SBOTools.SQLExec("INSERT INTO OITM (ItemCode, ItemName, ManSerNum) VALUES ('LOC1', 'Nacelle', 'Y')")
        Dim lCard As SAPbobsCOM.CustomerEquipmentCards = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
        lCard.CustomerCode = "C1"
        lCard.ItemCode = "LOC1"
        lCard.InternalSerialNum = "SN-1"
        ' Add returns 0 on success; on failure the assertion shows GetLastErrorDescription. The
        ' equipment card ties customer C1 to LOC1 with serial SN-1, which the contract line below
        ' names.
        Assert.True(lCard.Add() = 0, SBOTools.SBOcomp.GetLastErrorDescription)
        Dim lContract As SAPbobsCOM.ServiceContracts = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        lContract.CustomerCode = "C1"
        lContract.StartDate = #1/1/2024#
        lContract.EndDate = #12/31/2024#
        lContract.TerminationDate = #12/31/2024#
        lContract.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber
        lContract.Lines.ItemCode = "LOC1"
        lContract.Lines.InternalSerialNum = "SN-1"
        lContract.Lines.StartDate = #1/1/2024#
        lContract.Lines.EndDate = #12/31/2024#
        lContract.Lines.TerminationDate = #12/31/2024#
        Assert.True(lContract.Add() = 0, SBOTools.SBOcomp.GetLastErrorDescription)
        ' GetNewObjectKey gives, as a string, the key of the contract just added. It is used as
        ' ContractID in the CTR1 queries and as the key of the backup.
        Dim lID As String = SBOTools.SBOcomp.GetNewObjectKey()

        ' Unlinking keeps a backup under the contract key and removes the SN-1 line from CTR1.
        ' Relinking puts the line back, and the contract reloaded afterwards still has the
        ' serial-number type.
        Assert.True(SBOTools.UnLinkServiceContract(lID), SBOTools.LastErrorString)
        Assert.True(SBOTools.colBackupLinkServiceContract.Contains(lID))
        Assert.Equal(0, Count("SELECT COUNT(*) FROM CTR1 WHERE ContractID=" & lID & " AND InternalSN='SN-1'"))
        Assert.True(SBOTools.ReLinkServiceContract(lID), SBOTools.LastErrorString)
        Assert.Equal(1, Count("SELECT COUNT(*) FROM CTR1 WHERE ContractID=" & lID & " AND InternalSN='SN-1'"))
        Assert.True(lContract.GetByKey(CInt(lID)))
        Assert.Equal(SAPbobsCOM.BoContractTypes.ct_SerialNumber, lContract.ContractType)
        ' Once the backup entry is removed by hand, ReLinkServiceContract finds nothing for this
        ' key and returns False.
        SBOTools.colBackupLinkServiceContract.Remove(lID)
        ' A contract that was not unlinked has nothing to relink.
        Assert.False(SBOTools.ReLinkServiceContract(lID))
    End Sub

    <Fact>
    Public Sub CheckLicense_refuses_without_a_valid_key()
        ' On a fresh database, no licence is stored and CheckInstall sets lReboot to True.
        Assert.Equal(LicenseLib.enLicenseStatut.enLicenseAbsente, LicenseLib.CheckLicense(CType(0, LicenseLib.en_StorageType)))
        Dim lReboot As Boolean = False
        LicenseLib.CheckInstall(lReboot)
        Assert.True(lReboot)
        LicenseLib.ShowFrmLicense()
        Dim lForm As Form = SBOTools.SBOforms.Item("MG2S_Licence")
        Assert.Contains("Aucune licence", CType(lForm.Items.Item("lStatut").Specific, StaticText).Caption)
        ' A made-up key is refused, the form stays open and nothing is stored.
        AddHandler SBOTools.SBOapp.ItemEvent, AddressOf LicenceEvents
        Host.Type(lForm, "tCle", "20991231." & Convert.ToBase64String(New Byte(255) {}))
        lForm.Items.Item("1").Click()
        Assert.Contains("pas valide", Host.Messages(Host.Messages.Count - 1))
        Assert.True(SBOTools.FormExists("MG2S_Licence"))
        Assert.Equal(LicenseLib.enLicenseStatut.enLicenseAbsente, LicenseLib.CheckLicense(CType(0, LicenseLib.en_StorageType)))
    End Sub

    <Fact>
    Public Sub DocMonitor_CheckInstall_creates_its_table_once()
        ' The first CheckInstall returns True and creates the table with its LastSeen column and
        ' its ixDocNum index. The second returns False because the table already exists.
        Assert.True(clsDocMonitor.CheckInstall())
        Assert.True(SBOTools.UDFExists("IXVINOR_DocOuverts", "LastSeen"))
        Assert.True(SBOTools.IndexExists("IXVINOR_DocOuverts", "ixDocNum"))
        Assert.False(clsDocMonitor.CheckInstall())
    End Sub

    <Fact>
    Public Sub DocMonitor_keeps_the_open_documents()
        clsDocMonitor.CheckInstall()
        ' Series 5 and number 42 are recorded as open by XCost. GetOpenState names the holder, and
        ' with "XCost" as its last argument it returns "".
        clsDocMonitor.WriteOpen("XCost", 5, 42)
        Assert.Contains("dans XCost", clsDocMonitor.GetOpenState(5, "42"))
        Assert.Equal("", clsDocMonitor.GetOpenState(5, "42", -1, True, "", "XCost"))
        clsDocMonitor.WriteUpdate("XCost", 5, 42)
        ' After WriteUpdate, the state asked with 60 as third argument is still not empty.
        Assert.NotEqual("", clsDocMonitor.GetOpenState(5, "42", 60))
        ' WriteClose removes the row, so the state is empty again.
        clsDocMonitor.WriteClose(5, 42)
        Assert.Equal("", clsDocMonitor.GetOpenState(5, "42"))
    End Sub

    <Fact>
    Public Sub DocMonitor_clears_rows_by_process_and_age()
        clsDocMonitor.CheckInstall()
        ' Rows 7, 8 and 9 are written. Row 9 is then given a process id that does not run,
        ' ClearInexistantProcess removes it, and ClearForMyProcess("SAP") removes row 7.
        ' ClearOlderThan(3600) keeps the fresh row 8, which is all that remains.
        clsDocMonitor.WriteOpen("SAP", 1, 7)
        clsDocMonitor.WriteOpen("XCost", 1, 8)
        clsDocMonitor.WriteOpen("XCost", 1, 9)
        ' Row 9 belongs to a process that no longer runs.
        SBOTools.SQLExec("UPDATE [@IXVINOR_DocOuverts] SET U_ProcessID='999999' WHERE U_DocNum='9'")
        clsDocMonitor.ClearOlderThan(3600)
        clsDocMonitor.ClearInexistantProcess()
        clsDocMonitor.ClearForMyProcess("SAP")
        Assert.Equal("8", SBOTools.GetSelect("SELECT U_DocNum FROM [@IXVINOR_DocOuverts]"))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM [@IXVINOR_DocOuverts]"))
    End Sub

    <Fact>
    Public Sub DocMonitor_blocks_a_quotation_open_in_another_application()
        SBOTools.SQLExec("INSERT INTO OCRD (CardCode, CardName) VALUES ('C1', 'Client 1')")
        SBOTools.SQLExec("INSERT INTO OQUT (DocEntry, DocNum, Series, CardCode, DocStatus) VALUES (1, 42, 5, 'C1', 'O')")
        ' The quotation seeded above has series 5 and number 42, the same pair that WriteOpen
        ' marks as held by XCost. Opening it therefore shows "déjà ouvert" and disables button
        ' "1".
        clsDocMonitor.Init(SBOTools.SBOapp, clsDocMonitor.en_TypeAction.Ignore, clsDocMonitor.en_TypeAction.Bloque)
        clsDocMonitor.WriteOpen("XCost", 5, 42)
        Dim lForm As Form = SBOTools.SBOapp.OpenForm(BoFormObjectEnum.fo_Quotation, "", "1")
        Assert.Contains("déjà ouvert", Host.Messages(Host.Messages.Count - 1))
        Assert.False(lForm.Items.Item("1").Enabled)
        ' Once XCost lets it go, the quotation opens freely and is recorded as open in SAP.
        clsDocMonitor.WriteClose(5, 42, "XCost")
        lForm = SBOTools.SBOapp.OpenForm(BoFormObjectEnum.fo_Quotation, "", "1")
        Assert.True(lForm.Items.Item("1").Enabled)
        Assert.NotEqual("", clsDocMonitor.GetOpenState(5, "42", -1, True, "SAP"))
    End Sub

    ' As the program's item event handler does (modLocaOne.2).
    Private Sub LicenceEvents(ByVal pFormUID As String, ByRef pEvent As ItemEvent, ByRef pBubble As Boolean)
        ' Only events of forms of type MG2S_Licence are passed on. pBubble is passed ByRef, so
        ' FrmLicense_ItemEvent can stop the event.
        If pEvent.FormTypeEx = "MG2S_Licence" Then LicenseLib.FrmLicense_ItemEvent(pFormUID, pEvent, pBubble)
    End Sub

End Class
