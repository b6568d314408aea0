Imports System.IO
Imports System.Runtime.InteropServices
Imports ObsaTix
Imports Xunit
Imports SrvType = ObsaTix.ADOTools.en_DataServerTypes

' ObsaTix.ADOTools' database jobs on SQL Server databases of the DI stand-in (SQLite files in a
' temporary data folder), reached through the ADODB stand-in.
Public Class ObsaTixTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own GUID-named data folder, so database files never collide; Dispose
    ''' removes it.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "obsatix-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        SAPbobsCOM.CompanyDb.DataDir = _dir
        SAPbobsCOM.CompanyDb.Reset()
        ' OptimizationMode is shared, and TableExistence switches it to ModeAccess, so each test
        ' sets it back to ModeCompatible.
        ADOTools.OptimizationMode = ADOTools.enumModes.ModeCompatible
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SAPbobsCOM.CompanyDb.Reset()
        ' The folder is checked first, because Directory.Delete throws when the path does not
        ' exist.
        If Directory.Exists(_dir) Then Directory.Delete(_dir, True)
    End Sub

    ' Creates the database on the server (through master) and opens it.
    Private Function NewBase(pNom As String) As ADODB.Connection
        ' The first connection names no database and uses Windows authentication; CreateDataBase
        ' creates pNom through it. The second connection opens pNom with the sa login.
        ADOTools.CreateDataBase(ADOTools.CreateADOCnx("srv", SrvType.MSSQL2012, "", "", True), pNom)
        Return ADOTools.CreateADOCnx("srv", SrvType.MSSQL2012, "sa", "pw", False, pNom)
    End Function

    ' A new database holding table Articles with three rows.
    Private Function Base(pNom As String) As ADODB.Connection
        Dim cn = NewBase(pNom)
        ' The seeded rows serve the tests below. A1 is complete with Prix 120.5, the only price
        ' above 100. A2 has an apostrophe in Libelle and a NULL Entree. A3 has NULL in both
        ' Libelle and Prix. The ID values come from the identity column, so they are 1, 2 and 3.
        cn.Execute("CREATE TABLE Articles (ID int IDENTITY(1,1) PRIMARY KEY, Code nvarchar(20) NOT NULL, Libelle nvarchar(100) NULL, Prix numeric(19,2), Entree datetime)")
        cn.Execute("INSERT INTO Articles (Code, Libelle, Prix, Entree) VALUES ('A1', N'Nacelle', 120.5, '20240115')")
        cn.Execute("INSERT INTO Articles (Code, Libelle, Prix, Entree) VALUES ('A2', N'Groupe l''électrogène', 80, NULL)")
        cn.Execute("INSERT INTO Articles (Code, Libelle, Prix, Entree) VALUES ('A3', NULL, NULL, '20240201')")
        Return cn
    End Function

    ''' <summary>
    ''' With Windows authentication, the string uses Integrated Security and has no User ID or
    ''' Password. Each SQL Server version selects its own SQLNCLI provider, and HANADB gives an ODBC
    ''' driver string instead.
    ''' </summary>
    <Theory>
    <InlineData(SrvType.MSSQL, True, "Provider=SQLNCLI;Integrated Security=SSPI;Data Source=srv;Initial Catalog=Ventes")>
    <InlineData(SrvType.MSSQL2005, False, "Provider=SQLNCLI;Data Source=srv;User ID=sa;Password=pw;Initial Catalog=Ventes")>
    <InlineData(SrvType.MSSQL2008, False, "Provider=SQLNCLI10;Data Source=srv;User ID=sa;Password=pw;Initial Catalog=Ventes")>
    <InlineData(SrvType.MSSQL2012, False, "Provider=SQLNCLI11;Data Source=srv;User ID=sa;Password=pw;Initial Catalog=Ventes")>
    <InlineData(SrvType.HANADB, False, "DRIVER={HDBODBC32};UID=sa;PWD=pw;SERVERNODE=srv;DATABASE=Ventes")>
    Public Sub ConnectionStringForEachServerType(pType As SrvType, pAuthWin As Boolean, pAttendu As String)
        Assert.Equal(pAttendu, ADOTools.GetConnectionStringFromParameters("srv", pType, "sa", "pw", pAuthWin, "Ventes"))
    End Sub

    <Fact>
    Public Sub ConnectionStringRefusesAnUnsupportedServer()
        ' An unsupported server type throws a plain Exception whose message names the type.
        Dim ex = Assert.Throws(Of Exception)(Function() ADOTools.GetConnectionStringFromParameters("srv", SrvType.MySQL, "sa", "pw", False))
        Assert.Contains("'MySQL'n'est pas géré", ex.Message)
    End Sub

    <Fact>
    Public Sub OpensTheDatabaseItNames()
        Base("Ventes")
        ' The database is found by its name, Ventes, even though the server name differs. Opening
        ' a database that does not exist throws a COMException with E_FAIL.
        Dim cn = ADOTools.CreateADOCnx("autre-serveur", SrvType.MSSQL2008, "", "", True, "Ventes")
        Assert.Equal(3, ADOTools.GetSelect(cn, "SELECT COUNT(*) FROM Articles"))
        Dim ex = Assert.Throws(Of COMException)(Function() ADOTools.CreateADOCnx("srv", SrvType.MSSQL2012, "", "", True, "Absente"))
        Assert.Equal(&H80004005, ex.ErrorCode)
    End Sub

    <Fact>
    Public Sub ServerTime()
        Dim cn = ADOTools.CreateADOCnx("srv", SrvType.MSSQL, "", "", True)
        ' The server time has to lie within five seconds either side of the local clock.
        Assert.InRange(ADOTools.GetServerDateTime(cn), Now.AddSeconds(-5), Now.AddSeconds(5))
    End Sub

    <Fact>
    Public Sub CreatesADatabase()
        Dim master = ADOTools.CreateADOCnx("srv", SrvType.MSSQL2012, "", "", True)
        Assert.False(ADOTools.DataBaseExists(master, "Neuve"))
        ADOTools.CreateDataBase(master, "Neuve")
        Assert.True(ADOTools.DataBaseExists(master, "Neuve"))
        Dim cn = ADOTools.CreateADOCnx("srv", SrvType.MSSQL2012, "", "", True, "Neuve")
        ' A new database has no tables, so the list is empty and TableExists is False.
        Assert.Empty(ADOTools.GetTablesFromDataBase(cn, "Neuve"))
        Assert.False(ADOTools.TableExists(cn, "Articles"))
    End Sub

    <Fact>
    Public Sub TableExistence()
        Dim cn = Base("Ventes")
        ' TableExists ignores case and square brackets, so "[articles]" is found. The
        ' three-argument overload takes the database name. ModeAccess must give the same answers
        ' as ModeCompatible.
        Assert.Equal({"Articles"}, ADOTools.GetTablesFromDataBase(cn, "Ventes"))
        Assert.True(ADOTools.TableExists(cn, "[articles]"))
        Assert.True(ADOTools.TableExists(cn, "Ventes", "Articles"))
        Assert.False(ADOTools.TableExists(cn, "Absente"))
        Assert.False(ADOTools.TableExists(cn, "Ventes", "Absente"))
        ADOTools.OptimizationMode = ADOTools.enumModes.ModeAccess
        Assert.True(ADOTools.TableExists(cn, "Articles"))
        Assert.False(ADOTools.TableExists(cn, "Absente"))
    End Sub

    <Fact>
    Public Sub ColumnCatalog()
        Dim cn = Base("Ventes")
        ' Column names are matched without regard to case. Libelle is nullable because it was
        ' declared NULL, Code is not, and ID is reported as the identity column.
        Assert.True(ADOTools.ColumnExists(cn, "Ventes", "Articles", "code"))
        Assert.False(ADOTools.ColumnExists(cn, "Ventes", "Articles", "Absente"))
        Assert.True(ADOTools.ColumnIsNullable(cn, "Ventes", "Articles", "Libelle"))
        Assert.False(ADOTools.ColumnIsNullable(cn, "Ventes", "Articles", "Code"))
        Assert.Equal("ID", ADOTools.ColumnIdentityFormTable(cn, "Ventes", "Articles"))
    End Sub

    <Fact>
    Public Sub ColumnChanges()
        Dim cn = Base("Ventes")
        ' The column is widened to 200 before being renamed. Its value survives, the new size is
        ' kept under the new name, and the old name disappears.
        ADOTools.AddColumn(cn, "Ventes", "Articles", "Stock", "int")
        ADOTools.ModifyColumn(cn, "Ventes", "Articles", "Libelle", "nvarchar(200)")
        Assert.True(ADOTools.RenommeChamp(cn, "Articles", "Libelle", "Designation"))
        Dim rs = cn.Execute("SELECT Stock, Designation FROM Articles WHERE Code = 'A1'")
        Assert.Equal(200, rs.Fields("Designation").DefinedSize)
        Assert.Equal("Nacelle", rs.Fields("Designation").Value)
        Assert.False(ADOTools.ColumnExists(cn, "Ventes", "Articles", "Libelle"))
    End Sub

    <Fact>
    Public Sub ProceduresFunctionsAndViews()
        Dim cn = Base("Ventes")
        cn.Execute("CREATE VIEW vPrix AS SELECT Code, Prix FROM Articles")
        ' ViewExists finds the view but returns False for the table Articles. No procedure or
        ' function exists in this database.
        Assert.True(ADOTools.ViewExists(cn, "Ventes", "vPrix"))
        Assert.False(ADOTools.ViewExists(cn, "Ventes", "Articles"))
        Assert.False(ADOTools.ProcedureExists(cn, "Ventes", "spPrix"))
        Assert.False(ADOTools.FunctionExists(cn, "Ventes", "fnPrix"))
    End Sub

    <Fact>
    Public Sub RecordCountAndTypedGetters()
        ' With Nothing as the connection, the count comes from the recordset: 3 rows, read in the
        ' order A1, A2, A3. Column names are matched without regard to case. A NULL date reads as
        ' 31/12/1899, a NULL string as "" and a NULL number as 0. For a column that does not
        ' exist, the getters give "" and Date.MinValue.
        Dim rs = Base("Ventes").Execute("SELECT * FROM Articles ORDER BY Code")
        Assert.Equal(3, ADOTools.GetRecordCount(Nothing, rs))
        Assert.Equal("Nacelle", ADOTools.FGetStr(rs, "libelle"))
        Assert.Equal(120.5, ADOTools.FGetVal(rs, "Prix"))
        Assert.Equal(#1/15/2024#, ADOTools.FGetDate(rs, "Entree"))
        rs.MoveNext()
        Assert.Equal(#12/31/1899#, ADOTools.FGetDate(rs, "Entree"))
        rs.MoveNext()
        Assert.Equal("", ADOTools.FGetStr(rs, "Libelle"))
        Assert.Equal(0.0, ADOTools.FGetVal(rs, "Prix"))
        Assert.Equal("", ADOTools.FGetStr(rs, "Absent"))
        Assert.Equal(Date.MinValue, ADOTools.FGetDate(rs, "Absent"))
    End Sub

    <Fact>
    Public Sub RecordCountOfAServerCursorIsCounted()
        Base("Ventes")
        Dim cn As New ADODB.Connection
        ' A recordset opened this way reports -1 as its RecordCount, yet GetRecordCount still
        ' returns 1: only A1 has a price above 100.
        cn.ConnectionString = ADOTools.GetConnectionStringFromParameters("srv", SrvType.MSSQL2012, "", "", True, "Ventes")
        cn.Open()
        Dim rs As New ADODB.Recordset
        rs.Open("SELECT Code FROM Articles WHERE Prix > 100", cn)
        Assert.Equal(-1, rs.RecordCount)
        Assert.Equal(1, ADOTools.GetRecordCount(cn, rs))
    End Sub

    <Fact>
    Public Sub GetSelectGivesTheFirstValue()
        Dim cn = Base("Ventes")
        ' GetSelect gives the first value of the first row. When no row is found it gives "", but
        ' a NULL value comes back as DBNull.Value.
        Assert.Equal("Groupe l'électrogène", ADOTools.GetSelect(cn, "SELECT Libelle FROM Articles WHERE Code = 'A2'"))
        Assert.Equal("", ADOTools.GetSelect(cn, "SELECT Libelle FROM Articles WHERE Code = 'Z9'"))
        Assert.Equal(DBNull.Value, ADOTools.GetSelect(cn, "SELECT Libelle FROM Articles WHERE Code = 'A3'"))
    End Sub

    <Fact>
    Public Sub CopiesATableToAnotherDatabase()
        Dim src = Base("Source")
        Dim dst = NewBase("Cible")
        ' Articles is copied from Source into a new table Copie in Cible. A3's NULL Prix arrives
        ' as 0.0, while A2's NULL Entree stays DBNull.
        Assert.True(ADOTools.CopyTable(src, dst, "Articles", "Copie", "SQLServer", pForceMonoThread:=True))
        Dim dt = ADOTools.QueryToDataTable("SELECT Code, Libelle, Prix, Entree FROM Copie ORDER BY Code", dst)
        Assert.Equal(3, dt.Rows.Count)
        Assert.Equal("Groupe l'électrogène", dt.Rows(1)("Libelle"))
        Assert.Equal(120.5, dt.Rows(0)("Prix"))
        Assert.Equal(0.0, dt.Rows(2)("Prix"))
        Assert.Equal(#2/1/2024#, dt.Rows(2)("Entree"))
        Assert.Equal(DBNull.Value, dt.Rows(1)("Entree"))
    End Sub

    <Fact>
    Public Sub CopyOfAMissingTableReportsItsError()
        Dim src = Base("Source")
        ' Copying a table that does not exist returns False. The error number and a message naming
        ' the table are left in LastErrorNum and LastErrorString.
        Assert.False(ADOTools.CopyTable(src, NewBase("Cible"), "Absente", pForceMonoThread:=True))
        Assert.Equal(&H80040E37, ADOTools.LastErrorNum)
        Assert.Contains("Absente", ADOTools.LastErrorString)
    End Sub

    <Fact>
    Public Sub CopyCollectsTheRowsThatFail()
        Dim src = Base("Source")
        Dim dst = Base("Cible")
        Dim erreurs As New Collection
        ' Cible already holds the same three rows, so both rows kept by the filter "Code <> 'A3'"
        ' fail. Each failure is stored in erreurs with its error number and its INSERT statement.
        ' CopyTable still returns True, and the target keeps its three rows.
        Assert.True(ADOTools.CopyTable(src, dst, "Articles", , "SQLServer", , "Code <> 'A3'", True, erreurs, , , True))
        Assert.Equal(2, erreurs.Count)
        Dim e1 As ADOTools.sErreurCopie = erreurs(1)
        Assert.Equal(&H80040E2F, e1.ErrNumber)
        Assert.StartsWith("INSERT INTO [Articles]", e1.Requete)
        Assert.Equal(3, ADOTools.GetSelect(dst, "SELECT COUNT(*) FROM Articles"))
    End Sub

    ''' <summary>
    ''' Each row array fills ID, Code, Prix and Remarque in that order. Remarque is a column that
    ''' the table Articles does not have.
    ''' </summary>
    Private Shared Function TableArticles(ParamArray pLignes()() As Object) As DataTable
        Dim dt As New DataTable("Articles")
        dt.Columns.Add("ID", GetType(Integer))
        dt.Columns.Add("Code", GetType(String))
        dt.Columns.Add("Prix", GetType(Decimal))
        dt.Columns.Add("Remarque", GetType(String))
        For Each l In pLignes
            dt.Rows.Add(l)
        Next
        Return dt
    End Function

    <Fact>
    Public Sub DataSetAndDataTableToDB()
        Dim cn = Base("Ventes")
        Dim ds As New DataSet
        ' After the call, Articles holds only rows 10 and 11, so the three seeded rows are gone.
        ' The Remarque value is not written, since Articles has no such column, and row 11's
        ' DBNull Prix is stored as NULL. Each DataTable is written to the table of the same name,
        ' which is why Familles is created beforehand.
        ds.Tables.Add(TableArticles({10, "B1", 12.5D, "colonne ignorée"}, {11, "B2", DBNull.Value, ""}))
        Dim familles As New DataTable("Familles")
        familles.Columns.Add("Nom")
        familles.Rows.Add("Levage")
        ds.Tables.Add(familles)
        cn.Execute("CREATE TABLE Familles (Nom nvarchar(30))")
        ADOTools.DataSetToDB(ds, cn, True)
        Assert.Equal(2, ADOTools.GetSelect(cn, "SELECT COUNT(*) FROM Articles"))
        Assert.Equal(12.5D, ADOTools.GetSelect(cn, "SELECT Prix FROM Articles WHERE ID = 10"))
        Assert.Equal(DBNull.Value, ADOTools.GetSelect(cn, "SELECT Prix FROM Articles WHERE ID = 11"))
        Assert.Equal("Levage", ADOTools.GetSelect(cn, "SELECT Nom FROM Familles"))
    End Sub

    <Fact>
    Public Sub DataTableToDBRollsBackOnAFailingRow()
        Dim cn = Base("Ventes")
        ' The second row reuses ID 1, which already exists, so its INSERT fails. Because a
        ' transaction is used, row 20 is rolled back too and the count stays at 3.
        Dim dt = TableArticles({20, "C1", 1D, ""}, {1, "C2", 2D, ""})
        Dim ex = Assert.Throws(Of Exception)(Sub() ADOTools.DataTableToDB(dt, cn, pUseTransaction:=True))
        Assert.Contains("INSERT INTO [Articles]", ex.Message)
        Assert.Equal(3, ADOTools.GetSelect(cn, "SELECT COUNT(*) FROM Articles"))
    End Sub

    <Fact>
    Public Sub QueryToDataTable()
        ' The third argument becomes the TableName. Rows keep the query's order, and Prix comes
        ' back as Decimal.
        Dim dt = ADOTools.QueryToDataTable("SELECT Code, Prix FROM Articles ORDER BY Code", Base("Ventes"), "Prix")
        Assert.Equal("Prix", dt.TableName)
        Assert.Equal({"A1", "A2", "A3"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("Code")).ToArray)
        Assert.Equal(80D, dt.Rows(1)("Prix"))
    End Sub

    <Fact>
    Public Sub ReqToCSV()
        Dim cn = Base("Ventes")
        ' The output has a header line, uses ";" as separator and "." as decimal point, and leaves
        ' NULL values empty. A query that returns no row throws "Pas de résultat!".
        Dim f = ADOTools.ReqToCSV(cn, "SELECT Code, Libelle, Prix FROM Articles ORDER BY Code", , _dir, "export", Text.Encoding.UTF8)
        Assert.Equal({"Code;Libelle;Prix", "A1;Nacelle;120.5", "A2;Groupe l'électrogène;80", "A3;;"}, File.ReadAllLines(f, Text.Encoding.UTF8))
        Dim ex = Assert.Throws(Of Exception)(Function() ADOTools.ReqToCSV(cn, "SELECT Code FROM Articles WHERE 1 = 2", "vide", _dir))
        Assert.Equal("Pas de résultat!", ex.Message)
    End Sub

    <Fact>
    Public Sub SqlBlob2File()
        Dim cn = NewBase("Ventes")
        cn.Execute("CREATE TABLE Fichiers (Nom nvarchar(50), Contenu varbinary(max))")
        ' The blob is written with a byte parameter through CompanyDb's own connection to the file
        ' of the Ventes database.
        Using cmd = SAPbobsCOM.CompanyDb.Connect(SAPbobsCOM.CompanyDb.FilePath("Ventes")).CreateCommand()
            cmd.CommandText = "INSERT INTO Fichiers (Nom, Contenu) VALUES ('logo', @b)"
            Dim p = cmd.CreateParameter()
            p.ParameterName = "@b"
            p.Value = New Byte() {0, 1, 2, 255}
            cmd.Parameters.Add(p)
            cmd.ExecuteNonQuery()
        End Using
        Dim f = Path.Combine(_dir, "logo.bin")
        ' The varbinary value of the query's row is written to f, and its bytes are compared
        ' exactly.
        ADOTools.SqlBlob2File(cn, "SELECT Contenu FROM Fichiers WHERE Nom = 'logo'", f)
        Assert.Equal(New Byte() {0, 1, 2, 255}, File.ReadAllBytes(f))
    End Sub

    <Fact>
    Public Sub RecodeChamp()
        Dim cn = Base("Ventes")
        Dim reco = NewBase("Reco")
        reco.Execute("CREATE TABLE Correspondance (Source nvarchar(20), Destination nvarchar(20))")
        reco.Execute("INSERT INTO Correspondance (Source, Destination) VALUES ('A1', 'B1')")
        reco.Execute("INSERT INTO Correspondance (Source, Destination) VALUES ('A2', 'B2')")
        ' The mapping table lives in another database. A1 becomes B1 and A2 becomes B2, while A3
        ' has no mapping and keeps its code.
        Assert.True(ADOTools.RecodeChamp(cn, "Articles", "Code", reco, "Correspondance"))
        Dim dt = ADOTools.QueryToDataTable("SELECT ID, Code FROM Articles ORDER BY ID", cn)
        Assert.Equal({"B1", "B2", "A3"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("Code")).ToArray)
    End Sub

    <Fact>
    Public Sub BackgroundExecute()
        Dim cn = Base("Ventes")
        ' EndInvoke waits for the statement to finish. The outcome is read from the shared
        ' Background_Execute_Return rather than from an exception: 120.5 doubled gives 241. A
        ' failing statement sets Failed and leaves the server's message in LastErrorString.
        Dim ar = ADOTools.Background_Execute.BeginInvoke(cn, "UPDATE Articles SET Prix = Prix * 2", Nothing, Nothing)
        ADOTools.Background_Execute.EndInvoke(cn, ar)
        Assert.Equal(ADOTools.enBackground_Execute_Return.Ok, ADOTools.Background_Execute_Return)
        Assert.Equal(241D, ADOTools.GetSelect(cn, "SELECT Prix FROM Articles WHERE Code = 'A1'"))
        ar = ADOTools.Background_Execute.BeginInvoke(cn, "UPDATE Absente SET Prix = 0", Nothing, Nothing)
        ADOTools.Background_Execute.EndInvoke(cn, ar)
        Assert.Equal(ADOTools.enBackground_Execute_Return.Failed, ADOTools.Background_Execute_Return)
        Assert.Equal("Invalid object name 'Absente'.", ADOTools.LastErrorString)
    End Sub

    <Fact>
    Public Sub DiffTables()
        Dim src = Base("Source")
        Dim dst = Base("Cible")
        Const Req As String = "SELECT Code, Libelle, Prix FROM Articles"
        ' Identical sets give the text "False". Otherwise, each difference gives one line ending
        ' in vbCrLf, either "key : column 'source' <> 'target'" or "key : absent". Here A2's Prix
        ' is 80 against 99, and A3 is missing from the target.
        Assert.Equal("False", ADOTools.DiffTables(src, dst, Req, Req, "Code", "Code", "Code"))
        dst.Execute("UPDATE Articles SET Prix = 99 WHERE Code = 'A2'")
        dst.Execute("DELETE FROM Articles WHERE Code = 'A3'")
        Assert.Equal("A2 : Prix '80' <> '99'" & vbCrLf & "A3 : absent" & vbCrLf, ADOTools.DiffTables(src, dst, Req & " ORDER BY Code", Req, "Code", "Code", "Code"))
    End Sub

    ' Objets' rules for the values LocaOne reads from its forms and writes into its SQL.
    <Fact>
    Public Sub ObjetsReadsCommaDecimalsAndWritesSqlDates()
        ' xVal reads a comma as the decimal mark and turns DBNull into 0. StrClean doubles an
        ' apostrophe for an SQL literal. Date2SQL drops the time, writes yyyyMMdd and returns an
        ' already formatted string unchanged. AddDistinct ignores a repeated value.
        Assert.Equal(12.5, xVal("12,5"))
        Assert.Equal(0.0, xVal(DBNull.Value))
        Assert.Equal("l''outil", StrClean("l'outil"))
        Assert.Equal("20240115", Date2SQL(#1/15/2024 10:30:00 AM#))
        Assert.Equal("20240115", Date2SQL("20240115"))
        Dim souches As MG2SCollectionArrayList = New IXVINORCollectionArrayList
        souches.AddDistinct(12)
        souches.AddDistinct(12)
        Assert.Equal(1, souches.Count)
    End Sub

End Class
