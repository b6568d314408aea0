Imports Xunit
Imports SAPbobsCOM
Imports LocaOne
Imports LocaOne.modLocaOne

' Engine V3 of the periodic document generation (frmGenereDocs.TraiteContrat_V3), in preview.
Public Class GenereDocsTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own temporary data folder, named with a fresh GUID, so the
    ''' database files of separate tests never meet; Dispose deletes it again.
    ''' </summary>
    Private ReadOnly _dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "gendocs-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _form As SAPbouiCOM.Form
    ''' <summary>
    ''' Read in the field initialiser, which runs before the constructor switches the thread to
    ''' fr-FR, so Dispose can put back the culture the test runner had.
    ''' </summary>
    Private ReadOnly _culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

    Public Sub New()
        ' The add-on runs in French (its code reads "30/12/1899" as a date).
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        IO.Directory.CreateDirectory(_dir)
        ' The company database is created under the test's own folder and reset, so each test
        ' starts with no invoices and no events.
        CompanyDb.DataDir = _dir
        CompanyDb.Reset()
        SAPbouiCOM.Host.Reset()
        ' What the start calls once the licence check is passed.
        LorriNo.SBOTools.Connect("tests", False)
        ' The add-on's module variables SBOapp, SBOcomp and SBOforms are filled from SBOTools
        ' after Connect, so that frmGenereDocs works on this same session.
        SBOapp = LorriNo.SBOTools.SBOapp
        SBOcomp = LorriNo.SBOTools.SBOcomp
        SBOforms = LorriNo.SBOTools.SBOforms
        ' The user fields and the event table that CheckInstall adds.
        Exec("ALTER TABLE OINV ADD U_IXVINOR_ContractID NVARCHAR(20)")
        Exec("ALTER TABLE OINV ADD U_IXVINOR_DebPer DATETIME")
        Exec("ALTER TABLE OINV ADD U_IXVINOR_FinPer DATETIME")
        Exec("CREATE TABLE [@IXVINOR_LOCAONE_EVTCS] (Code NVARCHAR(50), Name NVARCHAR(100), U_ContractID INT, U_Nature INT, U_Date1 DATETIME, U_Annule NVARCHAR(1))")

        ' The generation screen: the result matrix ("#", selection, then 11 columns), the
        ' "preregistered" option and the date bounds.
        Const uid As String = "TGEN"
        ' After "#" and "Sel", the loop adds eleven edit columns named C2 through C12.
        Dim cols As String = "<column uid=""#"" type=""16""/><column uid=""Sel"" type=""121""/>"
        For i As Integer = 2 To 12
            cols &= "<column uid=""C" & i.ToString & """ type=""16""/>"
        Next
        SBOapp.LoadBatchActions("<Application><forms><action type=""add""><form uid=""" & uid & """ FormType=""IXVINOR_GenDoc"">" &
            "<items><action type=""add""><item uid=""Matrix"" type=""127""><specific><columns><action type=""add"">" & cols & "</action></columns></specific></item>" &
            "<item uid=""oPreenr"" type=""122""/><item uid=""DateDu"" type=""16""/><item uid=""DateAu"" type=""16""/><item uid=""DateDocDu"" type=""16""/><item uid=""DateDocAu"" type=""16""/>" &
            "</action></items></form></action></forms></Application>")
        _form = SBOforms.Item(uid)
        ' Dates are typed as yyyyMMdd. The bounds 01/01/2024 to 31/03/2024 cover three monthly
        ' periods of the contract: January, February and March.
        CType(_form.Items.Item("DateDu").Specific, SAPbouiCOM.EditText).Value = "20240101"
        CType(_form.Items.Item("DateAu").Specific, SAPbouiCOM.EditText).Value = "20240331"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Threading.Thread.CurrentThread.CurrentCulture = _culture
        ' The database is reset before its folder is deleted. A failed delete is swallowed so that
        ' cleanup never fails a test.
        CompanyDb.Reset()
        Try
            IO.Directory.Delete(_dir, True)
        Catch
        End Try
    End Sub

    Private Shared Sub Exec(ByVal sql As String)
        CompanyDb.Execute(CompanyDb.Connection, sql)
    End Sub

    ' Monthly contract 1 from 01/01/2024, billed in advance on the 1st; returns the alerts.
    Private Function Traite() As String
        Dim alertes As String = ""
        ' TraiteContrat_V3 fills the matrix of the form with the periods it finds and writes its
        ' warnings into alertes, which the function then returns.
        frmGenereDocs.TraiteContrat_V3(_form.UniqueID, "1", "C1", "Client 1", "Lieu", "Contrat 1", "F", #1/1/2024#, #12/31/2024#, #1/1/1899#,
                                       1, "M", 1, "", False, True, Nothing, #1/1/1899#, "", alertes)
        Return alertes
    End Function

    ' The period starts (column 9) of the rows listed.
    Private Function Periodes() As String
        Dim m As SAPbouiCOM.Matrix = _form.Items.Item("Matrix").Specific
        Dim s As String = ""
        ' Rows are read from 1 to RowCount, and each start date is followed by ";". For the first
        ' test this gives "01/02/2024;01/03/2024;" under fr-FR. When no row is listed, the result
        ' is "".
        For r As Integer = 1 To m.RowCount
            s &= CType(m.Columns.Item(9).Cells.Item(r).Specific, SAPbouiCOM.EditText).Value & ";"
        Next
        Return s
    End Function

    <Fact>
    Public Sub V3_lists_the_periods_not_yet_billed()
        ' A non-cancelled invoice for contract '1' covering 01/01/2024 to 31/01/2024 marks January
        ' as billed, so only February and March remain inside the date bounds.
        Exec("INSERT INTO OINV (DocEntry, DocNum, CANCELED, U_IXVINOR_ContractID, U_IXVINOR_DebPer, U_IXVINOR_FinPer) VALUES (1, 1, 'N', '1', '2024-01-01', '2024-01-31')")
        Assert.Equal("", Traite())
        ' ToShortDateString follows the thread culture, which is fr-FR here, so the expected text
        ' has the same format as the matrix cells.
        Assert.Equal(#2/1/2024#.ToShortDateString & ";" & #3/1/2024#.ToShortDateString & ";", Periodes())
    End Sub

    <Fact>
    Public Sub V3_skips_a_frozen_period_and_warns_of_a_partly_frozen_one()
        ' Frozen from 01/01 to 10/02: January is skipped, February is listed with a warning.
        Exec("INSERT INTO [@IXVINOR_LOCAONE_EVTCS] (Code, Name, U_ContractID, U_Nature, U_Date1, U_Annule) VALUES ('1', '1', 1, 3, '2024-01-01', 'N')")
        Exec("INSERT INTO [@IXVINOR_LOCAONE_EVTCS] (Code, Name, U_ContractID, U_Nature, U_Date1, U_Annule) VALUES ('2', '2', 1, 4, '2024-02-10', 'N')")
        Dim alertes As String = Traite()
        ' January is skipped even though no invoice exists. February starts before the freeze ends
        ' on 10/02 but is still listed, and March is untouched.
        Assert.Equal(#2/1/2024#.ToShortDateString & ";" & #3/1/2024#.ToShortDateString & ";", Periodes())
        ' The warning names the whole period, which ends on 29/02 because 2024 is a leap year.
        Assert.Contains("gelé sur une partie de la période 01/02/2024-29/02/2024", alertes)
    End Sub

End Class
