Imports Xunit
Imports SAPbobsCOM
Imports LocaOne
Imports LocaOne.modLocaOne

' The LocaOne wizards: their Load, their selection lists (only the rows whose serial number holds
' the text of "numserie", sorted on the column whose title is clicked) and the cards of a contract.
Public Class AssistantsTests
    Implements IDisposable

    ''' <summary>
    ''' A folder of its own for each test instance (the Guid in "N" form has no hyphens), made the
    ''' company data folder below and deleted in Dispose.
    ''' </summary>
    Private ReadOnly _dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "assist-" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so this runs before every test: the folder exists
    ''' and the company data and host are reset before the session is connected and the rows are
    ''' written.
    ''' </summary>
    Public Sub New()
        IO.Directory.CreateDirectory(_dir)
        CompanyDb.DataDir = _dir
        CompanyDb.Reset()
        SAPbouiCOM.Host.Reset()
        ' What the start calls once the licence check is passed.
        LorriNo.SBOTools.Connect("tests", False)
        ' The LocaOne module fields are set from the session SBOTools has just opened, so the
        ' wizards under test and the helpers below use the same application, company and forms.
        SBOapp = LorriNo.SBOTools.SBOapp
        SBOcomp = LorriNo.SBOTools.SBOcomp
        SBOforms = LorriNo.SBOTools.SBOforms
        ' The user fields that CheckInstall adds.
        Exec("ALTER TABLE OCTR ADD U_TypeLoc NVARCHAR(1)")
        ' With U_TypeLoc on OCTR, the two columns these wizards read exist on the test tables.
        Exec("ALTER TABLE OINS ADD U_IXVINOR_DmdRestitu NVARCHAR(1)")
        ' Contract 1 belongs to C2 and contract 2 to C1, the reverse of their IDs: the default
        ' order gives "1;2;" and sorting on "Code Client" gives "2;1;".
        Exec("INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, SrvcType, Status, CntrcType, U_TypeLoc) VALUES (1, 'C2', 'Beta', 'R', 'A', 'S', 'L')")
        Exec("INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, SrvcType, Status, CntrcType, U_TypeLoc) VALUES (2, 'C1', 'Alpha', 'R', 'A', 'S', 'L')")
        ' Contract 1 holds two cards (SN-A1, SN-A3) and contract 2 one (SN-B2), so a filter on
        ' "b2" keeps contract 2 only and the transfer test expects two cards for contract 1.
        Exec("INSERT INTO CTR1 (ContractID, InsID, InternalSN) VALUES (1, 10, 'SN-A1')")
        Exec("INSERT INTO CTR1 (ContractID, InsID, InternalSN) VALUES (2, 20, 'SN-B2')")
        Exec("INSERT INTO CTR1 (ContractID, InsID, InternalSN) VALUES (1, 11, 'SN-A3')")
        ' The equipment cards match the contract lines by insID and serial number.
        Exec("INSERT INTO OINS (insID, itemCode, internalSN) VALUES (10, 'A', 'SN-A1')")
        Exec("INSERT INTO OINS (insID, itemCode, internalSN) VALUES (11, 'A', 'SN-A3')")
        Exec("INSERT INTO OINS (insID, itemCode, internalSN) VALUES (20, 'B', 'SN-B2')")
    End Sub

    ''' <summary>
    ''' Any error while deleting the folder is swallowed, so it cannot change the test's outcome.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        CompanyDb.Reset()
        Try
            IO.Directory.Delete(_dir, True)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Runs the SQL straight on the company connection, outside the business objects.
    ''' </summary>
    Private Shared Sub Exec(ByVal sql As String)
        CompanyDb.Execute(CompanyDb.Connection, sql)
    End Sub

    ' The freeze wizard's pane 1 as its form file holds it: the list, the filter, Next.
    Private Shared Function FormGel() As SAPbouiCOM.Form
        ' Built by LoadBatchActions and not by the wizard's Load, so the filter tests need neither
        ' the parameters row nor the form file.
        Const uid As String = "TGEL"
        SBOapp.LoadBatchActions("<Application><forms><action type=""add""><form uid=""" & uid & """ FormType=""IXVINOR_FAssGEL"" pane=""1"">" &
            "<datasources><DataTables><DataTable Uid=""dtSel""/></DataTables></datasources><items><action type=""add"">" &
            "<item uid=""gSelection"" type=""128""><specific DataTable=""dtSel""/></item><item uid=""numserie"" type=""16""/>" &
            "<item uid=""bSuivant"" type=""4""/><item uid=""tInfos"" type=""16""/></action></items></form></action></forms></Application>")
        ' The form is found again by the uid given in the XML.
        Return SBOforms.Item(uid)
    End Function

    ''' <summary>
    ''' Reads the "Contrat" column of the grid row by row, with ";" after each value: rows 1 and 2
    ''' give "1;2;", and an empty table gives "".
    ''' </summary>
    Private Shared Function Contrats(ByVal f As SAPbouiCOM.Form) As String
        Dim g As SAPbouiCOM.Grid = f.Items.Item("gSelection").Specific
        Dim s As String = ""
        For i As Integer = 0 To g.DataTable.Rows.Count - 1
            s &= g.DataTable.GetValue("Contrat", i).ToString & ";"
        Next
        Return s
    End Function

    ' The parameters row "1" (delink group pGrpDelnk), the internal branches, and the freeze
    ' wizard's form file in AppPath.
    Private Sub PrepareGel(ByVal pGrpDelnk As Integer)
        ' Adding user table metadata returns 0 on success, so a failed setup stops the test here
        ' rather than in the wizard.
        For Each t In {"IXVINOR_LocaOne_Params", "IXVINOR_AgencesInt"}
            Dim md As SAPbobsCOM.UserTablesMD = SBOcomp.GetBusinessObject(BoObjectTypes.oUserTables)
            md.TableName = t
            Assert.Equal(0, md.Add())
        Next
        ' The user table is named without "@", while the field's table and the SQL use the "@"
        ' form.
        Dim fd As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields)
        fd.TableName = "@IXVINOR_LocaOne_Params"
        fd.Name = "GrpDelnk"
        fd.Type = BoFieldTypes.db_Numeric
        Assert.Equal(0, fd.Add())
        ' pGrpDelnk is written as given: the test passing 0 expects the Load to refuse.
        Exec("INSERT INTO [@IXVINOR_LOCAONE_PARAMS] (Code, Name, U_GrpDelnk) VALUES ('1', '1', " & pGrpDelnk.ToString & ")")
        ' One internal branch, so the Load test expects exactly one valid value in cAgenceInt.
        Exec("INSERT INTO [@IXVINOR_AGENCESINT] (Code, Name) VALUES ('A1', 'Agence 1')")
        ' AppPath ends with the separator because the form file name is appended by plain
        ' concatenation.
        AppPath = _dir & IO.Path.DirectorySeparatorChar
        ' Unlike FormGel, this file has the Date and Commentair user data sources, the cAgenceInt
        ' combo and bPrecedent, which the Load test reads.
        IO.File.WriteAllText(AppPath & "frmAssGEL.srf", "<Application><forms><action type=""add""><form uid=""X"" FormType=""IXVINOR_FAssGEL"" title=""Gel"">" &
            "<datasources><userdatasources><action type=""add""><datasource uid=""Date"" type=""10""/><datasource uid=""Commentair"" type=""9""/></action></userdatasources>" &
            "<DataTables><DataTable Uid=""dtSel""/></DataTables></datasources><items><action type=""add"">" &
            "<item uid=""gSelection"" type=""128""><specific DataTable=""dtSel""/></item><item uid=""numserie"" type=""16""/><item uid=""cAgenceInt"" type=""113""/>" &
            "<item uid=""bSuivant"" type=""4""/><item uid=""bPrecedent"" type=""4""/><item uid=""tInfos"" type=""16""/></action></items></form></action></forms></Application>")
    End Sub

    <Fact>
    Public Sub Gel_Load_opens_the_wizard_on_the_contract_list()
        ' The group value 5 is read back below from SBOTools.
        PrepareGel(5)
        frmAssistantGelContrat.frmAssistantGelContrat_Load()
        Dim f As SAPbouiCOM.Form = SBOforms.ActiveForm
        Assert.Equal("IXVINOR_FAssGEL", f.TypeEx)
        Assert.Equal(5, LorriNo.SBOTools.oItemGroupsDeLink)
        ' With no filter and no sort column, both contracts are listed in ID order.
        Assert.Equal("1;2;", Contrats(f))
        ' Today's date is expected in the yyyyMMdd form.
        Assert.Equal(Format(Now, "yyyyMMdd"), f.DataSources.UserDataSources.Item("Date").ValueEx)
        Assert.Equal(1, CType(f.Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).ValidValues.Count)
        Assert.False(f.Items.Item("bSuivant").Enabled)
    End Sub

    <Fact>
    Public Sub Gel_Load_is_refused_without_the_delink_group()
        PrepareGel(0)
        ' The form count is taken before the call, so an unchanged count shows that no form was
        ' opened.
        Dim n As Integer = SBOforms.Count
        frmAssistantGelContrat.frmAssistantGelContrat_Load()
        Assert.Equal(n, SBOforms.Count)
        Assert.Contains("Groupe utilisé pour delink", SAPbouiCOM.Host.Messages(0))
    End Sub

    <Fact>
    Public Sub Gel_list_keeps_the_contracts_of_the_serial_number_typed()
        Dim f As SAPbouiCOM.Form = FormGel()
        ' The lowercase "b2" still matches "SN-B2": the filter is expected to ignore case.
        CType(f.Items.Item("numserie").Specific, SAPbouiCOM.EditText).Value = "b2"
        ' Nothing as the column filters the rows without sorting them.
        frmAssistantGelContrat.frmAssistantGelContrat_bFiltre_Click(f.UniqueID, Nothing)
        Assert.Equal("2;", Contrats(f))
    End Sub

    <Fact>
    Public Sub Gel_list_sorts_on_the_clicked_column()
        Dim f As SAPbouiCOM.Form = FormGel()
        ' An empty numserie keeps every row; sorting on the customer code puts C1 (contract 2)
        ' before C2 (contract 1).
        frmAssistantGelContrat.frmAssistantGelContrat_bFiltre_Click(f.UniqueID, "Code Client")
        Assert.Equal("2;1;", Contrats(f))
    End Sub

    <Fact>
    Public Sub Gel_unknown_serial_number_empties_the_list_and_disables_Next()
        Dim f As SAPbouiCOM.Form = FormGel()
        ' Next is enabled first, so the assertion below shows the filter turning it off.
        f.Items.Item("bSuivant").Enabled = True
        ' "zz" is in no serial number, so no row is left.
        CType(f.Items.Item("numserie").Specific, SAPbouiCOM.EditText).Value = "zz"
        frmAssistantGelContrat.frmAssistantGelContrat_bFiltre_Click(f.UniqueID, Nothing)
        Assert.True(CType(f.Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.IsEmpty)
        Assert.False(f.Items.Item("bSuivant").Enabled)
    End Sub

    <Fact>
    Public Sub Transfert_lists_the_cards_of_the_chosen_contract_all_selected()
        ' The transfer wizard in contract mode, contract 1 chosen in the list.
        SBOapp.LoadBatchActions("<Application><forms><action type=""add""><form uid=""TTRF"" FormType=""IXVINOR_FAssTRF"">" &
            "<datasources><DataTables><DataTable Uid=""dtSel""/><DataTable Uid=""dtFE""/></DataTables></datasources><items><action type=""add"">" &
            "<item uid=""gSelection"" type=""128""><specific DataTable=""dtSel""/></item><item uid=""gSelFe"" type=""128""><specific DataTable=""dtFE""/></item>" &
            "<item uid=""cTypeSelec"" type=""113""><specific><ValidValues><action type=""add""><ValidValue value=""C"" description=""Contrat""/></action></ValidValues></specific></item>" &
            "</action></items></form></action></forms></Application>")
        ' The form has only what LoadFE reads: the contract grid, the card grid and the selection
        ' type set to contract mode.
        Dim f As SAPbouiCOM.Form = SBOforms.Item("TTRF")
        CType(f.Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Select("C", SAPbouiCOM.BoSearchKey.psk_ByValue)
        Dim g As SAPbouiCOM.Grid = f.Items.Item("gSelection").Specific
        ' One row for contract 1, selected as a user would select it.
        g.DataTable.ExecuteQuery("SELECT 1 AS 'Contrat'")
        g.Rows.SelectedRows.Add(0)

        frmAssistantTransfert.frmAssistantTransfert_LoadFE("TTRF")

        Dim fe As SAPbouiCOM.Grid = f.Items.Item("gSelFe").Specific
        ' The two cards of contract 1 are listed and both selected; SN-B2 of contract 2 is left
        ' out.
        Assert.Equal(2, fe.Rows.SelectedRows.Count)
        Assert.Equal("SN-A1;SN-A3", fe.DataTable.GetValue("Numero de serie", 0).ToString & ";" & fe.DataTable.GetValue("Numero de serie", 1).ToString)
    End Sub

End Class
