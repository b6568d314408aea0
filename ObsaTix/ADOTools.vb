' Wraps ADODB and ADOX for the rest of the program: it builds and opens connections to SQL Server,
' HANA, MySQL or Access-style databases, queries their catalogs, changes structure, and moves data
' in and out. Most methods take an open connection plus an en_DataServerTypes value or an IsHANA
' flag, choose a dialect-specific SQL text, and read one row whose presence (EOF or not) is the
' answer. CopyTable, DataTableToDB and AddIndex_Access write data as literal SQL statements and
' may hand them to the shared Background_Execute delegate, which reports through the shared
' Background_Execute_Return and LastError fields. OptimizationMode, also shared, decides how the
' single-name TableExists probes for a table, which CopyTable relies on.
Imports ADODB
Imports System.IO

''' <summary>
''' Every member is Shared, so the Last* fields, Background_Execute_Return and OptimizationMode are
''' process-wide values seen by every caller and every thread.
''' </summary>
Public Class ADOTools

    ''' <summary>
    ''' Optimization mode
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum enumModes
        ''' <summary>
        ''' For Access Compatible
        ''' </summary>
        ''' <remarks></remarks>
        ModeCompatible
        ''' <summary>
        ''' For Access Best
        ''' </summary>
        ''' <remarks></remarks>
        ModeAccess
        ''' <summary>
        ''' For SQL Server Best
        ''' </summary>
        ''' <remarks></remarks>
        ModeSQLServer

    End Enum
    ''' <summary>
    ''' Type de serveur de données
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum en_DataServerTypes
        ''' <summary>
        ''' Only MSSQL, MSSQL2005, MSSQL2008, MSSQL2012 and HANADB receive a connection string in
        ''' GetConnectionStringFromParameters; MSSQL2014 and MySQL reach its Throw. The metadata
        ''' methods test only for HANADB and MySQL and send every other value, MSSQL2014 included,
        ''' to the SQL Server syntax branch.
        ''' </summary>
        MSSQL = 1
        MSSQL2005 = 4
        MSSQL2008 = 6
        MSSQL2012 = 7
        MSSQL2014 = 8
        HANADB = 9
        MySQL = 3306
    End Enum
    ''' <summary>
    ''' Error structure
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure sErreurCopie
        ''' <summary>
        ''' Filled by CopyTable's error handler, one per recorded failure, and added to the caller's
        ''' collection; Requete holds whatever cRequete contains at that moment, which is the last
        ''' INSERT built and is still empty if the error came before the first row.
        ''' </summary>
        Public ErrNumber As Integer
        Public ErrDescription As String
        Public ErrSource As String
        Public Requete As String

    End Structure
    ''' <summary>
    ''' Optimization mode
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared OptimizationMode As ADOTools.enumModes = ADOTools.enumModes.ModeCompatible

#Region "Fonctionnement Multi-Thread Asynchrone des Execute ADO"
    ''' <summary>
    ''' The connection is declared ByRef, but BeginInvoke runs the target on a thread-pool thread,
    ''' so the worker and the caller share the same ADODB.Connection object while a statement runs.
    ''' </summary>
    Public Delegate Sub Delegate_Background_Execute(ByRef ADOdestination As ADODB.Connection, ByVal ReqSql As String)
    ''' <summary>
    ''' Single shared delegate instance behind every background execution in this class; since all
    ''' its calls write the same result fields, DataTableToDB keeps at most one of its own
    ''' statements in flight so those fields describe the statement it dispatched.
    ''' </summary>
    Public Shared Background_Execute As New Delegate_Background_Execute(AddressOf Proc_Background_Execute)
    ''' <summary>
    ''' LastErrorNum is written only by CopyTable's and AddIndex_Access's handlers; the background
    ''' worker sets LastErrorString and LastErrorSource but leaves LastErrorNum as it was.
    ''' </summary>
    Public Shared LastErrorNum As Integer
    Public Shared LastErrorString As String
    Public Shared LastErrorSource As String
    ''' <summary>
    ''' As an enum field it starts at 0, which is Running, so code that waits on it has to set it
    ''' first; DataTableToDB sets Ok before its first wait.
    ''' </summary>
    Public Shared Background_Execute_Return As enBackground_Execute_Return

    Public Enum enBackground_Execute_Return
        Running = 0
        Ok = 1
        Failed = 2
    End Enum

    ''' <summary>
    ''' Worker run by Background_Execute. It clears LastErrorString, marks Running, executes the
    ''' statement, then marks Ok or Failed; on failure LastErrorSource receives the stack trace
    ''' rather than the exception's Source. Because the message is cleared at the start of each
    ''' call, a caller has to read a failure before dispatching the next statement.
    ''' </summary>
    Private Shared Sub Proc_Background_Execute(ByRef ADOdestination As ADODB.Connection, ByVal ReqSql As String)
        LastErrorString = ""
        ' This assignment happens on the worker thread, so it can come after the caller has
        ' already tested the flag; callers that wait set Running themselves before BeginInvoke.
        Background_Execute_Return = enBackground_Execute_Return.Running
        Try
            ' adExecuteNoRecords tells ADO not to build a recordset for the result; it is OR-ed
            ' with adCmdText so the string is sent as command text.
            ADOdestination.Execute(ReqSql, , ADODB.ExecuteOptionEnum.adExecuteNoRecords Or ADODB.CommandTypeEnum.adCmdText)
            Background_Execute_Return = enBackground_Execute_Return.Ok
        Catch ex As Exception
            Background_Execute_Return = enBackground_Execute_Return.Failed
            LastErrorString = ex.Message
            LastErrorSource = ex.StackTrace
        End Try
    End Sub

#End Region

#Region "Access Connection"
    ''' <summary>
    ''' Get the connection string given parameters
    ''' </summary>
    ''' <param name="pServer"></param>
    ''' <param name="pServerType"></param>
    ''' <param name="pLogin"></param>
    ''' <param name="pPassword"></param>
    ''' <param name="pAuthWin"></param>
    ''' <param name="pDB"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetConnectionStringFromParameters(ByVal pServer As String, ByVal pServerType As en_DataServerTypes, _
                                                             ByVal pLogin As String, ByVal pPassword As String, ByVal pAuthWin As Boolean, _
                                                             Optional ByVal pDB As String = Nothing) As String
        ' Fills a template with $[SERVER], $[DB], $[Login] and $[Password] placeholders. Example:
        ' server "SRV", MSSQL2012, Windows authentication, pDB "Base" gives
        ' "Provider=SQLNCLI11;Integrated Security=SSPI;Data Source=SRV;Initial Catalog=Base"; with
        ' pDB left Nothing the text stops after "Data Source=SRV".
        Dim mCnxString As String = ""
        ' pAuthWin picks integrated security or login/password for the SQL Server providers; the
        ' HANA branch below replaces this text entirely, so for HANA the flag only decides whether
        ' the login placeholders get filled in.
        If pAuthWin Then
            mCnxString = "Integrated Security=SSPI;Data Source=$[SERVER]"
        Else
            mCnxString = "Data Source=$[SERVER];User ID=$[Login];Password=$[Password]"
        End If

        Dim sDB As String = ""

        Select Case pServerType
            Case en_DataServerTypes.MSSQL2008
                mCnxString = "Provider=SQLNCLI10;" & mCnxString
                sDB = "Initial Catalog=$[DB]"
            Case en_DataServerTypes.MSSQL2012
                mCnxString = "Provider=SQLNCLI11;" & mCnxString
                sDB = "Initial Catalog=$[DB]"
            Case en_DataServerTypes.MSSQL, en_DataServerTypes.MSSQL2005
                mCnxString = "Provider=SQLNCLI;" & mCnxString
                sDB = "Initial Catalog=$[DB]"
            Case en_DataServerTypes.HANADB
                ' The HANA string carries its own UID, PWD and SERVERNODE placeholders; with
                ' pAuthWin True they stay as literal $[Login] and $[Password] because the
                ' substitution at the end is skipped.
                mCnxString = "DRIVER={HDBODBC32};UID=$[Login];PWD=$[Password];SERVERNODE=$[SERVER]"
                sDB = "DATABASE=$[DB]"
            Case Else
                ' Reached by MSSQL2014 and MySQL; the message names the enum value through
                ' ToString.
                Throw New Exception("ADOTools.GetConnectionStringWithParameters : Le type de serveur '" & pServerType.ToString & "'n'est pas géré !")
        End Select

        ' The server is substituted before the catalog part is appended, so at this point only the
        ' provider and authentication text is affected.
        mCnxString = mCnxString.Replace("$[SERVER]", pServer)

        ' Only Nothing skips the catalog; an empty pDB still appends "Initial Catalog=" (or
        ' "DATABASE=" for HANA) with no name after it.
        If pDB IsNot Nothing Then
            mCnxString = (mCnxString & ";" & sDB).Replace("$[DB]", pDB)
        End If

        ' Login and password are substituted last and only without Windows authentication; the
        ' values are inserted as given, without quoting.
        If Not pAuthWin Then mCnxString = mCnxString.Replace("$[Login]", pLogin).Replace("$[Password]", pPassword)

        Return mCnxString

    End Function
    ''' <summary>
    ''' Get a connection given the parameters
    ''' </summary>
    ''' <param name="pServer"></param>
    ''' <param name="pServerType"></param>
    ''' <param name="pLogin"></param>
    ''' <param name="pPassword"></param>
    ''' <param name="pAuthWin"></param>
    ''' <param name="pDB"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateADOCnx(ByVal pServer As String, ByVal pServerType As en_DataServerTypes, _
                                         ByVal pLogin As String, ByVal pPassword As String, ByVal pAuthWin As Boolean, _
                                         Optional ByVal pDB As String = Nothing) As ADODB.Connection

        'Préparation de la chaine de connexion de la base sources :
        Dim mCnxString As String = GetConnectionStringFromParameters(pServer, pServerType, pLogin, pPassword, pAuthWin, pDB)

        ' Calls the string overload, which creates and opens the connection; assigning to the
        ' function name lets the HANA step below use the already open connection.
        CreateADOCnx = CreateADOCnx(mCnxString)

        ' VB treats Nothing as equal to "", so SET SCHEMA runs only for HANA with a non-empty
        ' database name. Double quotes inside the name are doubled: my"db is sent as "my""db".
        If Not pDB = "" AndAlso pServerType = en_DataServerTypes.HANADB Then
            CreateADOCnx.Execute("SET SCHEMA " & ControlChars.Quote & pDB.Replace("""", """""") & ControlChars.Quote)
        End If

    End Function
    ''' <summary>
    ''' Instructs ADO to open the database connexion given the connection string
    ''' </summary>
    ''' <param name="pCnxString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateADOCnx(ByVal pCnxString As String) As ADODB.Connection

        'Connexion à la base sources :
        CreateADOCnx = New ADODB.Connection()
        ' Both properties are set before Open; if Open fails the error propagates to the caller
        ' and no connection is returned.
        CreateADOCnx.ConnectionString = pCnxString
        CreateADOCnx.CursorLocation = CursorLocationEnum.adUseClientBatch
        CreateADOCnx.Open()

    End Function
    ''' <summary>
    ''' Get if the connection allows multiple statements Execude
    ''' </summary>
    ''' <param name="pADOcn"></param>
    ''' <param name="pServerType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsMultipleStatement(ByVal pADOcn As ADODB.Connection, _
                                               Optional ByVal pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean

        ' Probes by sending two statements separated by a semicolon (HANA needs FROM DUMMY). Any
        ' exception, whether from the batch syntax or from a broken connection, is reported as
        ' False.
        Dim RsTst As New ADODB.Recordset
        Try
            Dim vReq As String = ""
            If pServerType = en_DataServerTypes.HANADB Then
                vReq = "SELECT 1 FROM DUMMY;SELECT 2 FROM DUMMY"
            Else
                vReq = "SELECT 1;SELECT 2"
            End If
            RsTst.Open(vReq, pADOcn)
            RsTst.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Get the datetime from Database
    ''' </summary>
    ''' <param name="pADOcn"></param>
    ''' <param name="pServerType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetServerDateTime(ByVal pADOcn As ADODB.Connection, _
                                             Optional ByVal pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Date
        ' The dialect chooses the current-time function; the first field of the single row is
        ' converted with CDate, so the result is the server's clock, not the local one.
        Dim RsTst As New ADODB.Recordset

        Select Case pServerType
            Case en_DataServerTypes.HANADB
                RsTst.Open("SELECT NOW() FROM DUMMY", pADOcn)
            Case en_DataServerTypes.MySQL
                RsTst.Open("SELECT NOW()", pADOcn)
            Case Else
                RsTst.Open("SELECT GETDATE()", pADOcn)
        End Select

        GetServerDateTime = CDate(RsTst.Fields(0).Value)
        RsTst.Close()

    End Function
    ''' <summary>
    ''' Check if pDataBaseName exists inside pADOcn
    ''' </summary>
    ''' <param name="pADOcn"></param>
    ''' <param name="pDataBaseName"></param>
    ''' <param name="pServerType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DataBaseExists(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, _
                                          Optional ByVal pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean
        ' Each branch returns one row when the database (on HANA, the schema) is found; the name
        ' passes through Objets.StrClean before being placed in the quoted literal, and the answer
        ' is whether the recordset has a row.
        Dim RsTst As New ADODB.Recordset
        Select Case pServerType
            Case en_DataServerTypes.HANADB
                RsTst.Open("SELECT 1 FROM ""SYS"".""SCHEMAS"" WHERE ""SCHEMA_NAME"" = '" & Objets.StrClean(pDataBaseName) & "'", pADOcn)
            Case en_DataServerTypes.MySQL
                RsTst.Open("SELECT 1 FROM `information_schema`.`SCHEMATA` WHERE `SCHEMA_NAME` = '" & Objets.StrClean(pDataBaseName) & "'", pADOcn)
            Case Else
                RsTst.Open("SELECT 1 FROM " & """sys""" & "." & """databases""" & " WHERE " & """name""" & " = '" & Objets.StrClean(pDataBaseName) & "'", pADOcn)
        End Select

        DataBaseExists = Not RsTst.EOF
        RsTst.Close()

    End Function
    ''' <summary>
    ''' Crée une base de données
    ''' </summary>
    ''' <param name="pADOcn"></param>
    ''' <param name="pDataBaseName"></param>
    ''' <param name="pIsHANA"></param>
    ''' <param name="pCollation"></param>
    ''' <remarks></remarks>
    Public Shared Sub CreateDataBase(ByRef pADOcn As ADODB.Connection, _
                                            ByVal pDataBaseName As String, _
                                            Optional ByVal pIsHANA As Boolean = False, _
                                            Optional ByVal pCollation As String = "")
        Dim vReq As String

        ' Uses the IsHANA flag instead of a server type: HANA gets a schema, anything else a
        ' CREATE DATABASE to which pCollation is appended as given when not empty. Example:
        ' "Ventes" with "French_CI_AS" yields CREATE DATABASE "Ventes" COLLATE French_CI_AS.
        If pIsHANA Then
            pADOcn.Execute("CREATE SCHEMA " & """" & Objets.StrClean(pDataBaseName) & """")
        Else
            vReq = "CREATE DATABASE " & """" & Objets.StrClean(pDataBaseName) & """"
            If pCollation <> "" Then vReq = vReq & " COLLATE " & pCollation
            pADOcn.Execute(vReq)
        End If

    End Sub
    ''' <summary>
    ''' Instructs ADO to work on the selected database
    ''' </summary>
    ''' <param name="pADOcn"></param>
    ''' <param name="pDataBaseName"></param>
    ''' <param name="pServerType"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetCurrentDataBase(ByRef pADOcn As ADODB.Connection, _
                       ByVal pDataBaseName As String, _
                       Optional ByVal pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL)

        ' Switches the current database or schema of this connection, so later unqualified names
        ' resolve against it. The delimiter inside the name is doubled: on MySQL a`b becomes
        ' `a``b`, elsewhere a"b becomes "a""b".
        Select Case pServerType
            Case en_DataServerTypes.HANADB
                pADOcn.Execute("SET SCHEMA " & """" & pDataBaseName.Replace("""", """""") & """")
            Case en_DataServerTypes.MySQL
                pADOcn.Execute("USE `" & pDataBaseName.Replace("`", "``") & "`")
            Case Else
                pADOcn.Execute("USE " & """" & pDataBaseName.Replace("""", """""") & """")
        End Select
    End Sub
    ''' <summary>
    ''' Return the tables list for a database - Tested for HANA
    ''' </summary>
    ''' <param name="pADOcn"></param>
    ''' <param name="pDataBaseName"></param>
    ''' <param name="pIsHANA"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetTablesFromDataBase(ByRef pADOcn As ADODB.Connection, _
                                                 ByVal pDataBaseName As String, _
                                                 Optional ByVal pIsHANA As Boolean = False) As String()
        ' Starts from an empty array (upper bound -1) and grows it one slot per row, so three
        ' tables take it through lengths 0, 1, 2, 3. HANA filters SYS.TABLES by schema name; other
        ' servers read the three-part name "db"."sys"."tables". An empty database returns an empty
        ' array, not Nothing.
        Dim vRes(-1) As String
        Dim RsTst As New ADODB.Recordset
        If pIsHANA Then
            RsTst.Open("SELECT " & """" & "TABLE_NAME" & """" & " FROM " & """" & "SYS" & """" & "." & """" & "TABLES" & """" & _
               " WHERE " & """" & "SCHEMA_NAME" & """" & " = '" & Replace(pDataBaseName, "'", "''") & "'", pADOcn)
        Else
            RsTst.Open("SELECT " & """" & "name" & """" & " FROM " & """" & pDataBaseName.Replace("""", """""") & """" & "." & """" & "sys" & """" & "." & """" & "tables" & """", pADOcn)
        End If
        Do While Not RsTst.EOF
            ' ReDim to upper bound Length adds exactly one element; the new last index is then
            ' Length - 1.
            ReDim Preserve vRes(vRes.Length)
            vRes(vRes.Length - 1) = RsTst.Fields(0).Value.ToString
            RsTst.MoveNext()
        Loop

        GetTablesFromDataBase = vRes
        RsTst.Close()

    End Function
    ''' <summary>
    ''' Check if the table exists
    ''' </summary>
    ''' <param name="pADOcn"></param>
    ''' <param name="pTable"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TableExists(ByRef pADOcn As ADODB.Connection, ByVal pTable As String) As Boolean

        ' Two strategies chosen by the shared OptimizationMode: ModeAccess probes with a query,
        ' the other modes search the ADOX catalog.
        If OptimizationMode = enumModes.ModeAccess Then
            Try
                'Changement de la requête pour gérer les noms de Table à espaces : [nomtable] :
                Dim cTable As String = pTable
                ' Unquoted names are wrapped in brackets so names with spaces work: My Table
                ' becomes [My Table]; names already starting with [ or " are left as they are.
                If Not (cTable.StartsWith("[") OrElse cTable.StartsWith("""")) Then
                    cTable = "[" & cTable & "]"
                End If

                Dim RsTst As New Recordset
                ' WHERE 1=2 returns no rows, so only the existence of the table is tested; any
                ' error, a lost connection included, means False.
                RsTst.Open("SELECT * FROM " & cTable & " WHERE 1=2", pADOcn)
                RsTst.Close()
                ' ReleaseComObject frees the COM recordset immediately instead of at garbage
                ' collection.
                Runtime.InteropServices.Marshal.ReleaseComObject(RsTst)
                RsTst = Nothing

                Return True
            Catch ex As Exception
                Return False
            End Try
        Else 'Mode de compatibilité le + fort :
            ' Strips one leading [ or " and one trailing ] or ", then uppercases, so "[Clients]"
            ' and clients both become CLIENTS for a case-insensitive comparison with catalog
            ' names.
            Dim Cat As New ADOX.Catalog
            Dim cTable As String = pTable
            If cTable.StartsWith("[") OrElse cTable.StartsWith("""") Then
                cTable = cTable.Substring(1)
            End If

            If cTable.EndsWith("]") OrElse cTable.EndsWith("""") Then
                cTable = cTable.Substring(0, cTable.Length - 1)
            End If

            cTable = cTable.ToUpper
            Cat.ActiveConnection = pADOcn
            ' An empty catalog has no item 0 to compare.
            If Cat.Tables.Count = 0 Then Return False
            Dim i As Integer = 0
            ' The loop stops either on a match or at the last index without testing it; the final
            ' comparison decides. With tables A, B, C: searching B stops at i=1 and returns True;
            ' searching Z stops at i=2 and returns False because C differs.
            While i < Cat.Tables.Count - 1 And Not (Cat.Tables(i).Name.ToUpper = cTable)
                i += 1
            End While

            Return Cat.Tables(i).Name.ToUpper = cTable
        End If

    End Function
    ''' <summary>
    ''' Check if the table exists - Checked with HANA
    ''' </summary>
    ''' <param name="pADOcn"></param>
    ''' <param name="pDataBaseName"></param>
    ''' <param name="pTableName"></param>
    ''' <param name="pServerType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TableExists(ByRef pADOcn As ADODB.Connection, _
                       ByVal pDataBaseName As String, _
                       ByVal pTableName As String, _
                       Optional ByVal pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean

        ' Takes an explicit database and server type, so unlike the single-name overload it never
        ' depends on OptimizationMode; the answer is whether the catalog query returns a row.
        Dim RsTst As New ADODB.Recordset
        Select Case pServerType
            Case en_DataServerTypes.HANADB
                RsTst.Open("SELECT 1 FROM " & """" & "SYS" & """" & "." & """" & "TABLES" & """" & _
                           " WHERE " & """" & "SCHEMA_NAME" & """" & " = '" & Objets.StrClean(pDataBaseName) & "'" & _
                           " AND " & """" & "TABLE_NAME" & """" & " = '" & Objets.StrClean(pTableName) & "'", pADOcn)
            Case en_DataServerTypes.MySQL
                RsTst.Open("SELECT 1 FROM " & """" & Objets.StrClean(pDataBaseName) & """.INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='" & Objets.StrClean(pTableName) & "'", pADOcn)
            Case Else
                RsTst.Open("SELECT 1 FROM " & """" & Objets.StrClean(pDataBaseName) & """" & "." & """" & "sys" & """" & "." & """" & "tables" & """" & _
                           " WHERE " & """" & "name" & """" & " = '" & Objets.StrClean(pTableName) & "'", pADOcn)
        End Select

        TableExists = Not RsTst.EOF
        RsTst.Close()

    End Function
    ''' <summary>
    ''' Check if the field exists in the current recordset
    ''' </summary>
    ''' <param name="pRecordSet"></param>
    ''' <param name="pNomChamp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FieldExists(ByRef pRecordSet As ADODB.Recordset, ByVal pNomChamp As String) As Boolean
        ' Case-insensitive search over the recordset's field names with the same pattern as the
        ' catalog search in TableExists: the scan stops at the last index and the final comparison
        ' decides. Example: fields ID, Nom; looking for nom stops at i=1 and returns True.
        ' FGetVal, FGetStr, FGetDate and DiffTables call it before reading a field.
        Dim i As Integer
        Dim vNomChamp As String

        vNomChamp = pNomChamp.ToUpper
        i = 0
        If pRecordSet.Fields.Count = 0 Then Return False
        While (i < pRecordSet.Fields.Count - 1) And Not (pRecordSet.Fields(i).Name.ToUpper = vNomChamp)
            i += 1
        End While

        Return pRecordSet.Fields(i).Name.ToUpper = vNomChamp

    End Function
    ''' <summary>
    ''' Check if the column exists in the given Table - Checked with HANA
    ''' </summary>
    ''' <param name="pADOcn"></param>
    ''' <param name="pDataBaseName"></param>
    ''' <param name="pTableName"></param>
    ''' <param name="pColumnName"></param>
    ''' <param name="pServerType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ColumnExists(ByRef pADOcn As ADODB.Connection, _
                       ByVal pDataBaseName As String, _
                       ByVal pTableName As String, _
                       ByVal pColumnName As String, _
                       Optional ByVal pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean

        ' Same row-presence test as TableExists with the column name added; on SQL Server the
        ' table is matched through OBJECT_NAME(object_id) over the columns of the named database.
        Dim RsTst As New ADODB.Recordset
        Select Case pServerType
            Case en_DataServerTypes.HANADB
                RsTst.Open("SELECT 1 FROM " & "SYS.TABLE_COLUMNS" & _
                           " WHERE " & "SCHEMA_NAME" & "='" & Objets.StrClean(pDataBaseName) & "'" & _
                           " AND " & "TABLE_NAME" & "='" & Objets.StrClean(pTableName) & "'" & _
                           " AND " & "COLUMN_NAME" & "='" & Objets.StrClean(pColumnName) & "'", pADOcn)
            Case en_DataServerTypes.MySQL
                RsTst.Open("SELECT 1 FROM `information_schema`.`COLUMNS` C WHERE TABLE_NAME = '" & Objets.StrClean(pTableName) & "' AND COLUMN_NAME = '" & Objets.StrClean(pColumnName) & "' AND TABLE_SCHEMA = '" & Objets.StrClean(pDataBaseName) & "'", pADOcn)
            Case Else
                RsTst.Open("SELECT 1 FROM " & """" & Objets.StrClean(pDataBaseName) & """" & "." & """" & "sys" & """" & "." & """" & "columns" & """" & _
                           " WHERE OBJECT_NAME(" & """" & "object_id" & """" & ") = '" & Objets.StrClean(pTableName) & "'" & _
                           " AND " & """" & "name" & """" & " = '" & Objets.StrClean(pColumnName) & "'", pADOcn)
        End Select

        ColumnExists = Not RsTst.EOF
        RsTst.Close()

    End Function
    ''' <summary>
    ''' Check if the column is nullable in a Table - Checked with HANA
    ''' </summary>
    ''' <param name="pADOcn"></param>
    ''' <param name="pDataBaseName"></param>
    ''' <param name="pTableName"></param>
    ''' <param name="pColumnName"></param>
    ''' <param name="pServerType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ColumnIsNullable(ByRef pADOcn As ADODB.Connection, _
                       ByVal pDataBaseName As String, _
                       ByVal pTableName As String, _
                       ByVal pColumnName As String, _
                       Optional ByVal pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean

        ' Each branch produces one value where 1 means nullable: HANA maps IS_NULLABLE 'TRUE',
        ' MySQL maps 'YES', and SQL Server returns its is_nullable bit directly.
        Dim RsTst As New ADODB.Recordset
        Select Case pServerType
            Case en_DataServerTypes.HANADB
                RsTst.Open("SELECT CASE WHEN " & """" & "IS_NULLABLE" & """" & " = 'TRUE' THEN 1 ELSE 0 END" & " FROM " & "SYS.TABLE_COLUMNS" & _
                           " WHERE " & "SCHEMA_NAME" & "='" & Objets.StrClean(pDataBaseName) & "'" & _
                           " AND " & "TABLE_NAME" & "='" & Objets.StrClean(pTableName) & "'" & _
                           " AND " & "COLUMN_NAME" & "='" & Objets.StrClean(pColumnName) & "'", pADOcn)
            Case en_DataServerTypes.MySQL
                RsTst.Open("SELECT CASE WHEN IS_NULLABLE = 'YES' THEN 1 ELSE 0 END FROM `information_schema`.`COLUMNS` C WHERE TABLE_SCHEMA = '" & Objets.StrClean(pDataBaseName) & "' AND TABLE_NAME = '" & Objets.StrClean(pTableName) & "' AND COLUMN_NAME = '" & Objets.StrClean(pColumnName) & "'", pADOcn)
            Case Else
                RsTst.Open("SELECT is_nullable FROM " & """" & pDataBaseName.Replace("""", """""") & """." & """" & "sys" & """" & "." & """" & "columns" & """" & _
                           " WHERE OBJECT_NAME(" & """" & "object_id" & """" & ") = '" & Objets.StrClean(pTableName) & "'" & _
                           " AND " & """" & "name" & """" & " = '" & Objets.StrClean(pColumnName) & "'", pADOcn)
        End Select

        ' There is no EOF check: if the column does not exist, reading Fields(0) on the empty
        ' recordset raises an ADO error instead of returning False.
        ColumnIsNullable = RsTst.Fields(0).Value = 1
        RsTst.Close()

    End Function
    ''' <summary>
    ''' Get the Table Identity column, if it exists
    ''' </summary>
    ''' <param name="pADOcn"></param>
    ''' <param name="pDataBaseName"></param>
    ''' <param name="pTableName"></param>
    ''' <param name="pIsHANA"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ColumnIdentityFormTable(ByRef pADOcn As ADODB.Connection, _
                       ByVal pDataBaseName As String, _
                       ByVal pTableName As String, _
                       Optional ByVal pIsHANA As Boolean = False) As String

        ' Finds the identity column in the catalog: on HANA a column generated BY DEFAULT AS
        ' IDENTITY, on SQL Server one with is_identity = 1. Connection.Execute returns a new
        ' recordset that replaces the one created here. Only the first row is read, and a table
        ' without an identity column gives "".
        Dim RsTst As New ADODB.Recordset

        If pIsHANA Then
            RsTst = pADOcn.Execute("SELECT " & """" & "COLUMN_NAME" & """" & " from " & """" & "SYS" & """" & "." & """" & "COLUMNS" & """" & _
                               " WHERE " & """" & "SCHEMA_NAME" & """" & " = '" & Objets.StrClean(pDataBaseName) & "'" & _
                               " AND " & """" & "TABLE_NAME" & """" & " = '" & Objets.StrClean(pTableName) & "'" & _
                               " AND " & """" & "GENERATION_TYPE" & """" & " = 'BY DEFAULT AS IDENTITY'")
        Else
            RsTst = pADOcn.Execute("select name from " & """" & Objets.StrClean(pDataBaseName) & """" & "." & """" & "sys" & """" & "." & """" & "columns" & """" & _
                               " where " & """" & "object_id" & """" & " = object_id('" & Objets.StrClean(pTableName) & "') and " & """" & "is_identity" & """" & " = 1")
        End If

        If RsTst.EOF Then
            ColumnIdentityFormTable = ""
        Else
            ColumnIdentityFormTable = CStr(RsTst.Fields(0).Value)
        End If
        RsTst.Close()

    End Function
    ''' <summary>
    ''' Set the identity of the Table od
    ''' </summary>
    ''' <param name="pADOcn"></param>
    ''' <param name="pDataBaseName"></param>
    ''' <param name="pTableName"></param>
    ''' <param name="pIsHANA"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetTableIdentityOFF(ByRef pADOcn As ADODB.Connection, _
                       ByVal pDataBaseName As String, _
                       ByVal pTableName As String, _
                       Optional ByVal pIsHANA As Boolean = False) 'Ne PAS UTILISER AVEC HANAdB

        ' The HANA branch looks up the identity column and redefines it as plain INT; the other
        ' branch turns IDENTITY_INSERT ON, which lets explicit values be written into the identity
        ' column on this connection.
        Dim vColName As String

        If pIsHANA Then
            vColName = ColumnIdentityFormTable(pADOcn, pDataBaseName, pTableName, pIsHANA)
            pADOcn.Execute("ALTER TABLE " & """" & Objets.StrClean(pDataBaseName) & """" & "." & """" & Objets.StrClean(pTableName) & """" & _
                           " ALTER (""" & Objets.StrClean(vColName) & """ INT)")
        Else
            ' db..table resolves through the default schema; both names pass through
            ' Objets.StrClean but are not quoted.
            pADOcn.Execute("SET IDENTITY_INSERT " & Objets.StrClean(pDataBaseName) & ".." & Objets.StrClean(pTableName) & " ON;")
        End If

    End Sub
    ''' <summary>
    ''' Check is TYPE exists inside database - compatible HANAdb
    ''' </summary>
    ''' <param name="pADOCn"></param>
    ''' <param name="pDataBaseName"></param>
    ''' <param name="pTypeName"></param>
    ''' <param name="pServerType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TypeExists(ByRef pADOCn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pTypeName As String, Optional ByVal pServerType As en_DataServerTypes = en_DataServerTypes.HANADB) As Boolean

        ' Only HANA is handled, and it is also this method's default; HANA lists user-defined
        ' table types in SYS.TABLES with IS_USER_DEFINED_TYPE = 'TRUE'. Any other server type
        ' throws, with the enum's numeric value in the message.
        Dim RsTst As New ADODB.Recordset
        Select Case pServerType
            Case en_DataServerTypes.HANADB
                RsTst.Open("SELECT 1 FROM " & """" & "SYS" & """" & "." & """" & "TABLES" & """" & _
                           " WHERE " & """" & "SCHEMA_NAME" & """" & " = '" & Objets.StrClean(pDataBaseName) & "'" & _
                           " AND " & """" & "IS_USER_DEFINED_TYPE" & """" & " = 'TRUE'" & _
                           " AND " & """" & "TABLE_NAME" & """" & " = '" & Objets.StrClean(pTypeName) & "'", pADOCn)
            Case Else
                Throw New Exception("ADOTools.TypeExists : Le type de serveur '" & CInt(pServerType) & "' n'est pas géré !")
        End Select

        TypeExists = Not RsTst.EOF
        RsTst.Close()

    End Function
    ''' <summary>
    ''' Check is PROCEDURE exists inside database - compatible HANAdb
    ''' </summary>
    ''' <param name="pADOCn"></param>
    ''' <param name="pDataBaseName"></param>
    ''' <param name="pProcedureName"></param>
    ''' <param name="pServerType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ProcedureExists(ByRef pADOCn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pProcedureName As String, Optional ByVal pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean

        ' Row presence decides. MySQL looks in information_schema.PARAMETERS restricted to
        ' ROUTINE_TYPE 'PROCEDURE'; SQL Server reads sys.procedures of the named database.
        Dim RsTst As New ADODB.Recordset
        Select Case pServerType
            Case en_DataServerTypes.HANADB
                RsTst.Open("SELECT 1 FROM " & """" & "SYS" & """" & "." & """" & "PROCEDURES" & """" & _
                           " WHERE " & """" & "SCHEMA_NAME" & """" & " = '" & Objets.StrClean(pDataBaseName) & "'" & _
                           " AND " & """" & "PROCEDURE_NAME" & """" & " = '" & Objets.StrClean(pProcedureName) & "'", pADOCn)
            Case en_DataServerTypes.MySQL
                RsTst.Open("SELECT 1 FROM `information_schema`.`PARAMETERS` WHERE `ROUTINE_TYPE` = 'PROCEDURE' AND `SPECIFIC_SCHEMA` = '" & Objets.StrClean(pDataBaseName) & "' AND `SPECIFIC_NAME` = '" & Objets.StrClean(pProcedureName) & "'", pADOCn)
            Case Else
                RsTst.Open("SELECT 1 FROM " & """" & Objets.StrClean(pDataBaseName) & """" & "." & """" & "sys" & """" & "." & """" & "procedures" & """" & _
                           " WHERE " & """" & "name" & """" & " = '" & Objets.StrClean(pProcedureName) & "'", pADOCn)
        End Select

        ProcedureExists = Not RsTst.EOF
        RsTst.Close()

    End Function
    ''' <summary>
    ''' Check is FUNCTION exists inside database - compatible HANAdb
    ''' </summary>
    ''' <param name="pADOCn"></param>
    ''' <param name="pDataBaseName"></param>
    ''' <param name="pFunctionName"></param>
    ''' <param name="pServerType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FunctionExists(ByRef pADOCn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pFunctionName As String, Optional ByVal pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean

        ' On SQL Server the sys.objects types FN, IF, TF, FS and FT cover scalar, inline,
        ' table-valued and CLR functions, so any kind of function counts as existing.
        Dim RsTst As New ADODB.Recordset
        Select Case pServerType
            Case en_DataServerTypes.HANADB
                RsTst.Open("SELECT 1 FROM " & """SYS""" & "." & """FUNCTIONS""" & _
                        " WHERE " & """SCHEMA_NAME""" & " = '" & Objets.StrClean(pDataBaseName) & "'" & _
                        " AND " & """FUNCTION_NAME""" & " = '" & Objets.StrClean(pFunctionName) & "'", pADOCn)
            Case en_DataServerTypes.MySQL
                RsTst.Open("SELECT 1 FROM `information_schema`.`PARAMETERS` WHERE `ROUTINE_TYPE` = 'FUNCTION' AND `SPECIFIC_SCHEMA` = '" & Objets.StrClean(pDataBaseName) & "' AND `SPECIFIC_NAME` = '" & Objets.StrClean(pFunctionName) & "'", pADOCn)
            Case Else
                RsTst.Open("SELECT 1 FROM " & """" & Objets.StrClean(pDataBaseName) & """" & "." & """" & "sys" & """" & "." & """" & "objects" & """" & _
                           " WHERE " & """" & "type" & """" & " IN (N'FN', N'IF', N'TF', N'FS', N'FT')" & _
                           " AND " & """" & "NAME" & """" & " = '" & Objets.StrClean(pFunctionName) & "'", pADOCn)
        End Select

        FunctionExists = Not RsTst.EOF
        RsTst.Close()

    End Function
    ''' <summary>
    ''' Check is VIEW exists inside database - compatible HANAdb
    ''' </summary>
    ''' <param name="pADOcn"></param>
    ''' <param name="pDataBaseName"></param>
    ''' <param name="pViewName"></param>
    ''' <param name="pServerType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ViewExists(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pViewName As String, Optional ByVal pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean

        ' Row presence decides; HANA reads SYS.VIEWS, MySQL information_schema.VIEWS, SQL Server
        ' sys.views of the named database.
        Dim RsTst As New ADODB.Recordset
        Select Case pServerType
            Case en_DataServerTypes.HANADB
                RsTst.Open("SELECT 1 FROM " & """" & "SYS" & """" & "." & """" & "VIEWS" & """" & _
                           " WHERE " & """" & "SCHEMA_NAME" & """" & " = '" & Objets.StrClean(pDataBaseName) & "'" & _
                           " AND " & """" & "VIEW_NAME" & """" & " = '" & Objets.StrClean(pViewName) & "'", pADOcn)
            Case en_DataServerTypes.MySQL
                RsTst.Open("SELECT 1 FROM `information_schema`.`VIEWS` WHERE `TABLE_SCHEMA` = '" & Objets.StrClean(pDataBaseName) & "' AND `TABLE_NAME` = '" & Objets.StrClean(pViewName) & "'", pADOcn)
            Case Else
                RsTst.Open("SELECT 1 FROM " & """" & Objets.StrClean(pDataBaseName) & """" & "." & """" & "sys" & """" & "." & """" & "views" & """" & _
                           " WHERE " & """" & "name" & """" & " = '" & Objets.StrClean(pViewName) & "'", pADOcn)
        End Select

        ViewExists = Not RsTst.EOF
        RsTst.Close()

    End Function
    ''' <summary>
    ''' Add a column to the Table - compatible HANAdb
    ''' </summary>
    ''' <param name="pADOcn"></param>
    ''' <param name="pDataBaseName"></param>
    ''' <param name="pTableName"></param>
    ''' <param name="pColumnName"></param>
    ''' <param name="pType"></param>
    ''' <param name="pServerType"></param>
    ''' <remarks></remarks>
    Public Shared Sub AddColumn(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pTableName As String, ByVal pColumnName As String, ByVal pType As String, Optional ByVal pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL)
        ' Builds one ALTER TABLE per dialect: HANA wraps the column in ADD ( ), MySQL quotes with
        ' backticks, SQL Server uses "db"..table with the table name unquoted. The type text
        ' passes through Objets.StrClean like the names.
        Dim vReq As String = ""
        Select Case pServerType
            Case en_DataServerTypes.HANADB
                vReq = "ALTER TABLE " & """" & Objets.StrClean(pDataBaseName) & """" & "." & """" & Objets.StrClean(pTableName) & """" & _
                   " ADD " & "( " & """" & Objets.StrClean(pColumnName) & """" & " " & Objets.StrClean(pType) & ")"
            Case en_DataServerTypes.MySQL
                vReq = "ALTER TABLE `" & Objets.StrClean(pDataBaseName) & "`.`" & Objets.StrClean(pTableName) & "` ADD `" & Objets.StrClean(pColumnName) & "` " & Objets.StrClean(pType)
            Case Else
                vReq = "ALTER TABLE " & """" & Objets.StrClean(pDataBaseName) & """" & ".." & Objets.StrClean(pTableName) & _
                 " ADD " & """" & Objets.StrClean(pColumnName) & """" & " " & Objets.StrClean(pType)
        End Select
        pADOcn.Execute(vReq)

    End Sub
    ''' <summary>
    ''' Modify a Table column - compatible HANAdb
    ''' </summary>
    ''' <param name="pADOcn"></param>
    ''' <param name="pDataBaseName"></param>
    ''' <param name="pTableName"></param>
    ''' <param name="pColumnName"></param>
    ''' <param name="pType"></param>
    ''' <param name="pServerType"></param>
    ''' <remarks></remarks>
    Public Shared Sub ModifyColumn(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pTableName As String, ByVal pColumnName As String, ByVal pType As String, Optional ByVal pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL)
        ' Same layout as AddColumn with a different verb per dialect: HANA ALTER ( ), MySQL
        ' MODIFY, SQL Server ALTER COLUMN; the given type replaces the old definition.
        Dim vReq As String = ""
        Select Case pServerType
            Case en_DataServerTypes.HANADB
                vReq = "ALTER TABLE " & """" & Objets.StrClean(pDataBaseName) & """" & "." & """" & Objets.StrClean(pTableName) & """" & _
                   " ALTER " & "( " & """" & Objets.StrClean(pColumnName) & """" & " " & Objets.StrClean(pType) & ")"
            Case en_DataServerTypes.MySQL
                vReq = "ALTER TABLE `" & Objets.StrClean(pDataBaseName) & "`.`" & Objets.StrClean(pTableName) & "` MODIFY `" & Objets.StrClean(pColumnName) & "` " & Objets.StrClean(pType)
            Case Else
                vReq = "ALTER TABLE " & """" & Objets.StrClean(pDataBaseName) & """" & ".." & Objets.StrClean(pTableName) & _
                 " ALTER COLUMN " & """" & Objets.StrClean(pColumnName) & """" & " " & Objets.StrClean(pType)
        End Select
        pADOcn.Execute(vReq)

    End Sub
    ''' <summary>
    ''' Get the Table number of records
    ''' </summary>
    ''' <param name="pADOcn"></param>
    ''' <param name="pTb"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetRecordCount(ByRef pADOcn As Connection, ByRef pTb As Recordset) As Integer
        ' ADO reports -1 when the cursor cannot give a count; the recordset's Source is then
        ' wrapped as a derived table and counted on the server. Example: Source "SELECT * FROM T"
        ' gives SELECT COUNT(1) FROM (SELECT * FROM T)v. This fallback needs Source to be a SELECT
        ' text.
        Dim vCount As Integer = pTb.RecordCount
        If vCount = -1 Then
            Dim vReq As String = "SELECT COUNT(1) FROM (" + pTb.Source + ")v"
            Dim Rs As New Recordset
            Rs.Open(vReq, pADOcn)
            vCount = CInt(Rs.Fields(0).Value)
            Rs.Close()
        End If
        Return vCount
    End Function
    ''' <summary>
    ''' Get a numeric val from recordset
    ''' </summary>
    ''' <param name="pRecordSet"></param>
    ''' <param name="pFieldName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FGetVal(ByRef pRecordSet As ADODB.Recordset, ByVal pFieldName As String) As Double
        ' A missing field gives 0; a present one is handed to Objets.GetVal with 0 as fallback.
        If FieldExists(pRecordSet, pFieldName) Then
            FGetVal = Objets.GetVal(pRecordSet.Fields(pFieldName).Value, 0)
        Else
            FGetVal = 0
        End If

    End Function
    ''' <summary>
    ''' Get a string val from recordset
    ''' </summary>
    ''' <param name="pRecordSet"></param>
    ''' <param name="pFieldName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FGetStr(ByRef pRecordSet As ADODB.Recordset, ByVal pFieldName As String) As String
        If FieldExists(pRecordSet, pFieldName) Then
            FGetStr = Objets.GetStr(pRecordSet.Fields(pFieldName).Value, False)
        Else
            FGetStr = ""
        End If

    End Function
    ''' <summary>
    ''' Get a date val from recordset
    ''' </summary>
    ''' <param name="pRecordSet"></param>
    ''' <param name="pFieldName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FGetDate(ByRef pRecordSet As ADODB.Recordset, ByVal pFieldName As String) As Date
        ' Two different defaults: a missing field returns Date.MinValue, while a present field
        ' goes to Objets.GetDate with the date literal shown as its fallback.
        If FieldExists(pRecordSet, pFieldName) Then
            FGetDate = Objets.GetDate(pRecordSet.Fields(pFieldName).Value, #12/31/1899#)
        Else
            FGetDate = Date.MinValue
        End If

    End Function
    ''' <summary>
    ''' Rename a Table column
    ''' </summary>
    ''' <param name="ADOcn"></param>
    ''' <param name="pTable"></param>
    ''' <param name="pAncienNom"></param>
    ''' <param name="pNouveauNom"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RenommeChamp(ByRef ADOcn As ADODB.Connection, ByVal pTable As String, ByVal pAncienNom As String, ByVal pNouveauNom As String) As Boolean
        ' Renames through the ADOX catalog rather than SQL; errors propagate to the caller, so
        ' True is returned only after the rename succeeded.
        Dim Cat As New ADOX.Catalog
        Cat.ActiveConnection = ADOcn
        Cat.Tables(pTable).Columns(pAncienNom).Name = pNouveauNom 'Ok !!
        RenommeChamp = True
    End Function
    ''' <summary>
    ''' Get the ADO recordset result given the requested SQL
    ''' </summary>
    ''' <param name="ADOcn"></param>
    ''' <param name="ReqSql"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSelect(ByVal ADOcn As ADODB.Connection, ByVal ReqSql As String) As Object

        ' Returns the first field of the first row, or "" when there are no rows, so an empty
        ' result cannot be told apart from an empty-string value. The recordset is released with
        ' ReleaseComObject without Close.
        Dim RsSelect As New ADODB.Recordset
        RsSelect.Open(ReqSql, ADOcn)

        If RsSelect.EOF Then
            GetSelect = ""
        Else
            GetSelect = RsSelect.Fields(0).Value
        End If

        Runtime.InteropServices.Marshal.ReleaseComObject(RsSelect)
        RsSelect = Nothing

    End Function
    ''' <summary>
    ''' Get the HANA name of a table or of a column with its original case
    ''' </summary>
    ''' <param name="pADOcn"></param>
    ''' <param name="pTableName"></param>
    ''' <param name="pColumnName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function HANARestoreCase(ByVal pADOcn As ADODB.Connection, ByVal pTableName As String, Optional ByVal pColumnName As String = "") As String
        ' Looks up the stored spelling of a name by comparing uppercased forms, e.g. clients gives
        ' Clients. With a column name, the table name has to match exactly already. No schema
        ' filter is applied, so the first matching row from any schema is used; no match makes
        ' reading Fields(0) raise.
        Dim Rs As New ADODB.Recordset

        If pColumnName = "" Then
            Rs.Open("SELECT TABLE_NAME FROM SYS.TABLES WHERE UCASE(TABLE_NAME)=UCASE('" & Replace(pTableName, "'", "''") & "')", pADOcn)
        Else
            Rs.Open("SELECT COLUMN_NAME FROM SYS.COLUMNS WHERE TABLE_NAME='" & Replace(pTableName, "'", "''") & "' AND UCASE(COLUMN_NAME)=UCASE('" & Replace(pColumnName, "'", "''") & "')", pADOcn)
        End If

        HANARestoreCase = Objets.GetStr(Rs.Fields(0).Value, False)
        Rs.Close()

    End Function
    ''' <summary>
    ''' Copy a Table from source to destination ADO connexions
    ''' </summary>
    ''' <param name="ADOsource"></param>
    ''' <param name="ADOdestination"></param>
    ''' <param name="pNomTable"></param>
    ''' <param name="NomTableDestination"></param>
    ''' <param name="ModeCompatibilite"></param>
    ''' <param name="pProgressBar"></param>
    ''' <param name="pFiltre"></param>
    ''' <param name="pAppend"></param>
    ''' <param name="pColErreurs"></param>
    ''' <param name="pDoNotRebuildTable"></param>
    ''' <param name="pDoNotUseBrackets"></param>
    ''' <param name="pForceMonoThread"></param>
    ''' <param name="pSourceBracketOpen"></param>
    ''' <param name="pSourceBracketClose"></param>
    ''' <param name="pDestinationBracketOpen"></param>
    ''' <param name="pDestinationBracketClose"></param>
    ''' <param name="pDestinationIsHanaPleaseRestoreCases"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CopyTable(ByVal ADOsource As ADODB.Connection, ByVal ADOdestination As ADODB.Connection _
                                     , ByVal pNomTable As String _
                                     , Optional ByVal NomTableDestination As String = "*" _
                                     , Optional ByVal ModeCompatibilite As String = "Access" _
                                     , Optional ByRef pProgressBar As System.Windows.Forms.ProgressBar = Nothing _
                                     , Optional ByVal pFiltre As String = "" _
                                     , Optional ByVal pAppend As Boolean = False _
                                     , Optional ByRef pColErreurs As Collection = Nothing _
                                     , Optional ByVal pDoNotRebuildTable As Boolean = False _
                                     , Optional ByVal pDoNotUseBrackets As Boolean = False _
                                     , Optional ByVal pForceMonoThread As Boolean = False _
                                     , Optional ByVal pSourceBracketOpen As String = "[" _
                                     , Optional ByVal pSourceBracketClose As String = "]" _
                                     , Optional ByVal pDestinationBracketOpen As String = "[" _
                                     , Optional ByVal pDestinationBracketClose As String = "]" _
                                     , Optional ByVal pDestinationIsHanaPleaseRestoreCases As Boolean = False _
                                     ) As Boolean

        ' Copies one source table row by row: optional row count for the progress bar, SELECT *
        ' with the filter, optional drop or truncate and rebuild of the destination from the ADO
        ' field types, then one literal INSERT per source row. Errors after On Error GoTo land in
        ' Err_Erreur, which retries, records and continues, or returns False.
        Dim Rs As New ADODB.Recordset

        Dim vNb As Long = 0

        Dim vErrConnexionEtablie As Integer = 0

        Dim vInBrackets As String
        Dim nTypeModeCompatible As Boolean
        Dim vNbChamps As Integer
        Dim i As Integer
        Dim cChamp As String
        Dim cFinChamp As String
        Dim cSelectFrom As String
        Dim cTypeChamp As String
        Dim cRequete As String
        Dim bNePasTyper As Boolean

        ' Example: " Clients " becomes [Clients]; a name already starting with the open delimiter
        ' is kept, and pDoNotUseBrackets leaves it unwrapped. Source and destination may use
        ' different delimiters, e.g. [ ] on one side and " " on the other.
        vInBrackets = pNomTable.Trim
        If Not pDoNotUseBrackets AndAlso Not vInBrackets.StartsWith(pSourceBracketOpen) Then
            vInBrackets = pSourceBracketOpen & vInBrackets & pSourceBracketClose
        End If

        cChamp = ""
        cFinChamp = ""

        ' pFiltre is inserted as raw SQL after WHERE and used for both the count and the data
        ' query, so the progress bar maximum matches the rows read.
        If pFiltre <> "" Then cFinChamp = " WHERE " & pFiltre

        ' "*" means the source name, trimmed; it is then wrapped in the destination delimiters.
        If NomTableDestination = "*" Then NomTableDestination = pNomTable.Trim
        If Not pDoNotUseBrackets AndAlso Not NomTableDestination.StartsWith(pDestinationBracketOpen) Then
            NomTableDestination = pDestinationBracketOpen & NomTableDestination & pDestinationBracketClose
        End If

        ' From here any runtime error jumps to Err_Erreur; the name preparation above runs without
        ' that handler.
        On Error GoTo Err_Erreur
        If pProgressBar IsNot Nothing Then
            ' Maximum comes from a separate COUNT(*) query; the bar value is later raised by one
            ' per copied row.
            Rs.Open("SELECT count(*) FROM " & vInBrackets & cFinChamp, ADOsource)
            pProgressBar.Maximum = Rs.Fields(0).Value
            Rs.Close()
        End If

        cSelectFrom = "SELECT * FROM " & vInBrackets & cFinChamp
        Rs.Open(cSelectFrom, ADOsource)
        ' Last field index, the upper bound of both column loops below.
        vNbChamps = Rs.Fields.Count - 1
        ' Only the exact string "Access" selects Access mode; it makes strings longer than 255
        ' become text and dates be written as #MM/dd/yyyy#. The date and decimal type choices
        ' below compare the same string directly.
        nTypeModeCompatible = (ModeCompatibilite = "Access")
        ' pAppend True skips all structure work and inserts into the table as it stands. Otherwise
        ' the table is emptied with TRUNCATE when pDoNotRebuildTable, or dropped, and then created
        ' only if it no longer exists, so a truncated table keeps its structure.
        If Not pAppend Then
            If pDoNotRebuildTable Then
                ' This single-name TableExists follows OptimizationMode, so in ModeAccess it
                ' probes with a query and otherwise reads the ADOX catalog of the destination.
                If TableExists(ADOdestination, NomTableDestination) Then
                    cSelectFrom = "TRUNCATE TABLE " & NomTableDestination
                    ADOdestination.Execute(cSelectFrom)
                End If
            Else
                If TableExists(ADOdestination, NomTableDestination) Then
                    cSelectFrom = "DROP TABLE " & NomTableDestination
                    ADOdestination.Execute(cSelectFrom)
                End If
            End If

            If Not TableExists(ADOdestination, NomTableDestination) Then
                cSelectFrom = "CREATE TABLE " & NomTableDestination & " ("
                cTypeChamp = ""
                For i = 0 To vNbChamps
                    ' Types 128 and 204 (binary) are skipped here and in the INSERT loop with the
                    ' same test, so the created columns and the inserted columns stay aligned.
                    If Not (Rs.Fields(i).Type = 128) And Not (Rs.Fields(i).Type = 204) Then  'Image Array...
                        ' A field whose cleaned name is empty is left out of the created table
                        ' and, by the same test, out of every INSERT.
                        cChamp = Objets.CleanNomChamp(Rs.Fields(i).Name)
                        If cChamp.Length > 0 Then
                            If Not pDoNotUseBrackets Then
                                cTypeChamp = cTypeChamp & ", " & pDestinationBracketOpen & cChamp.Trim & pDestinationBracketClose
                            Else
                                cTypeChamp = cTypeChamp & ", " & cChamp.Trim & " "
                            End If
                            Select Case Rs.Fields(i).Type
                                Case 130, 203, 201, 200, 202, 129, 8      'NText, XML, VarCharMAX, VarChar, NVarChar, Text, BSTR
                                    ' AndAlso binds tighter than OrElse, so text is chosen when
                                    ' the size is -1, or in Access mode above 255, or above 8000
                                    ' in any mode. Examples: Access mode size 300 gives text;
                                    ' other modes size 300 give varchar( 300), the space coming
                                    ' from Str; size 9000 gives text.
                                    If Rs.Fields(i).DefinedSize = -1 OrElse _
                                        (nTypeModeCompatible AndAlso Rs.Fields(i).DefinedSize > 255 OrElse Rs.Fields(i).DefinedSize > 8000) Then
                                        cTypeChamp = cTypeChamp & " text"
                                    Else
                                        cTypeChamp = cTypeChamp & " varchar(" & Str(Objets.Min(Rs.Fields(i).DefinedSize, 8000)) & ")"
                                    End If
                                Case 204, 128      'VarBinary, Binary
                                    cTypeChamp = cTypeChamp & " varbinary(" & Str(Objets.Min(Rs.Fields(i).DefinedSize, 255)) & ")"
                                Case 205      'LongVarBinary
                                    ' Str(Min(size, 255)) caps the binary column at 255 bytes: a
                                    ' size of 1000 becomes varbinary( 255).
                                    cTypeChamp = cTypeChamp & " varbinary(" & Str(Objets.Min(Rs.Fields(i).DefinedSize, 255)) & ")"
                                Case 135, 7, 133, 134       'DBTimeStamp, Date, DBDate, DBTime
                                    ' Access mode keeps a date column; other modes use
                                    ' smalldatetime.
                                    If ModeCompatibilite = "Access" Then
                                        cTypeChamp = cTypeChamp & " date"
                                    Else 'Mode de compatibilité le + fort
                                        cTypeChamp = cTypeChamp & " smalldatetime"
                                    End If
                                Case 17, 2, 3, 16, 18, 19, 20, 21   'UnsignedTinyInt, SmallInt, Integer, TinyInt, UnsignedSmallInt, UnsignedInt, BigInt, UnsignedBigInt
                                    ' Every listed integer width, signed or unsigned, becomes
                                    ' integer.
                                    cTypeChamp = cTypeChamp & " integer"
                                Case 131, 139, 14, 5, 4   'Numeric, VarNumeric, Decimal, Double, Single
                                    ' Decimal and floating types become double in Access mode and
                                    ' real otherwise.
                                    If ModeCompatibilite = "Access" Then
                                        cTypeChamp = cTypeChamp & " double"
                                    Else
                                        cTypeChamp = cTypeChamp & " real"
                                    End If
                                Case 11 'Boolean
                                    cTypeChamp = cTypeChamp & " bit"
                                Case Else
                                    ' The message box is modal, so the copy waits until the user
                                    ' closes it.
                                    MsgBox("ATTENTION: type " & Str(Rs.Fields(i).Type) & " inconnu !  -champ " & Rs.Fields(i).Name & " ignoré- ", MsgBoxStyle.Exclamation)
                            End Select
                        End If
                    End If
                Next

                ' Each column was prefixed with ", ", so Mid(…, 2) drops the first comma: ", [A]
                ' integer, [B] bit" gives CREATE TABLE [T] ( [A] integer, [B] bit).
                cSelectFrom = cSelectFrom & Mid(cTypeChamp, 2) & ")"

                ADOdestination.Execute(cSelectFrom)
            End If
        End If

        ' bNePasTyper controls the INSERT column list: it is built on the first row only and
        ' reused for every later row, because it is set True once the first statement is formed.
        bNePasTyper = False
        If pProgressBar IsNot Nothing Then pProgressBar.Value = 0

        Dim mSB As New Text.StringBuilder
        Do While Not Rs.EOF
            If Not bNePasTyper Then
                cSelectFrom = "INSERT INTO " & NomTableDestination & " ("
            End If
            ' The value part is rebuilt in the same StringBuilder for each row, starting with ")
            ' VALUES (" which closes the column list.
            mSB.Remove(0, mSB.Length)
            mSB.Append(") VALUES (")

            For i = 0 To vNbChamps
                If Not (Rs.Fields(i).Type = 128) And Not (Rs.Fields(i).Type = 204) Then  'Image Array...
                    cChamp = Objets.CleanNomChamp(Rs.Fields(i).Name)
                    If cChamp.Length > 0 Then
                        If Not bNePasTyper Then
                            ' Restoring HANA case costs one catalog query per column, but only on
                            ' the first row because the column list is reused afterwards; double
                            ' quotes are removed from the table name before the lookup.
                            If pDestinationIsHanaPleaseRestoreCases Then cChamp = HANARestoreCase(ADOdestination, NomTableDestination.Replace("""", ""), cChamp)
                            If Not pDoNotUseBrackets Then
                                cSelectFrom = cSelectFrom & " " & pDestinationBracketOpen & cChamp.Trim & pDestinationBracketClose & ", "
                            Else
                                cSelectFrom = cSelectFrom & cChamp.Trim & ", "
                            End If
                        End If
                        Select Case Rs.Fields(i).Type
                            Case 130, 203, 201, 200, 202, 129, 8     'NText, XML, VarCharMAX, VarChar, NVarChar, Text, BSTR
                                ' A null string is written as '' rather than NULL; single quotes
                                ' are doubled, so O'Brien becomes 'O''Brien'.
                                If IsDBNull(Rs.Fields(i).Value) Then
                                    mSB.Append("'',")
                                Else
                                    mSB.Append("'")
                                    mSB.Append(Objets.GetStr(Rs.Fields(i).Value, False).Replace("'", "''"))
                                    mSB.Append("',")
                                End If
                            Case 135, 7, 133, 134
                                If IsDBNull(Rs.Fields(i).Value) Then
                                    mSB.Append("NULL,")
                                Else
                                    ' Only the date part is written, in both modes; the time of
                                    ' day is not copied. Access mode wraps the value in # with
                                    ' month first; otherwise it is a quoted yyyyMMdd literal.
                                    If nTypeModeCompatible Then
                                        mSB.Append("#")
                                        mSB.Append(Format(Rs.Fields(i).Value, "MM/dd/yyyy"))
                                        mSB.Append("#,")
                                    Else
                                        mSB.Append("'" & Format(Rs.Fields(i).Value, "yyyyMMdd"))
                                        mSB.Append("',")
                                    End If
                                End If
                            Case 131, 139, 128, 3, 2, 16, 17, 18, 19, 20, 21
                                ' Numeric nulls become 0. Str formats with a dot decimal separator
                                ' whatever the culture and puts a leading space before
                                ' non-negative numbers: 3.5 becomes " 3.5".
                                If IsDBNull(Rs.Fields(i).Value) Then
                                    mSB.Append("0,")
                                Else
                                    mSB.Append(Str(Rs.Fields(i).Value))
                                    mSB.Append(",")
                                End If
                            Case 4, 5, 14
                                If IsDBNull(Rs.Fields(i).Value) Then
                                    mSB.Append("0,")
                                Else
                                    mSB.Append(Str(Rs.Fields(i).Value))
                                    mSB.Append(",")
                                End If
                            Case 204, 205        'VarBinary, LongVarBinary
                            Case 11
                                If IsDBNull(Rs.Fields(i).Value) Then
                                    mSB.Append(("0,"))
                                Else
                                    ' Booleans become 1 or 0; null becomes 0.
                                    If Rs.Fields(i).Value Then mSB.Append(("1,")) Else mSB.Append(("0,"))
                                End If
                            Case Else
                                MsgBox("ATTENTION: type " & Str(Rs.Fields(i).Type) & " inconnu !  -champ " & Rs.Fields(i).Name & " ignoré- ", MsgBoxStyle.Exclamation)
                        End Select
                    End If
                End If
            Next
            If Not bNePasTyper Then
                ' Drops the trailing ", " of the column list, once, on the first row.
                cSelectFrom = Left(cSelectFrom, Len(cSelectFrom) - 2)
            End If

            bNePasTyper = True
            ' ToString(0, Length - 1) drops the last value's comma. Example: "INSERT INTO [T] (
            ' [Id],  [Nom]" plus ") VALUES ( 1,'a'" plus ")" gives INSERT INTO [T] ( [Id],  [Nom])
            ' VALUES ( 1,'a').
            cRequete = cSelectFrom & mSB.ToString(0, mSB.Length - 1) & ")"
            ' With pForceMonoThread the insert runs synchronously and a failure reaches
            ' Err_Erreur. Otherwise it is handed to Background_Execute without waiting and the
            ' loop moves to the next row; a failure of that insert shows only in the shared
            ' LastErrorString and Background_Execute_Return.
            If pForceMonoThread Then
                ADOdestination.Execute(cRequete, , ADODB.ExecuteOptionEnum.adExecuteNoRecords Or ADODB.CommandTypeEnum.adCmdText)
            Else
                Background_Execute.BeginInvoke(ADOdestination, cRequete, Nothing, Nothing)
            End If

            vNb = vNb + 1
            If pProgressBar IsNot Nothing Then pProgressBar.Value += 1
            ' DoEvents after each row keeps the window responsive and lets the progress bar
            ' repaint.
            System.Windows.Forms.Application.DoEvents()

            Rs.MoveNext()
        Loop

        Rs.Close()
        CopyTable = True
        ' Keeps the success path from falling through into the error label.
        Exit Function

Err_Erreur:
        ' For this error number the failing statement is retried with Resume. The counter is never
        ' reset within the call, so the first two occurrences retry and the third falls through to
        ' recording.
        If Err.Number = -2147467259 Then
            vErrConnexionEtablie = vErrConnexionEtablie + 1
            If vErrConnexionEtablie < 3 Then Resume
        End If

        LastErrorNum = Err.Number
        LastErrorString = Err.Description
        LastErrorSource = Err.Source

        ' With a collection supplied, any error other than -2147217865 is stored in it and
        ' execution resumes at the statement after the failing one, so the copy continues. Without
        ' a collection, or for that error number, the function returns False and stops.
        If pColErreurs IsNot Nothing AndAlso LastErrorNum <> -2147217865 Then
            'Ajout en erreur :
            Dim xErreur As New sErreurCopie
            xErreur.ErrNumber = Err.Number
            xErreur.ErrDescription = Err.Description
            xErreur.ErrSource = Err.Source
            xErreur.Requete = cRequete

            pColErreurs.Add(xErreur)
            Resume Next
        End If
        ' Reached when the error is neither retried nor recorded; the copy stops here and no
        ' exception reaches the caller.
        CopyTable = False

    End Function
    ''' <summary>
    ''' Rebuild a Table code column to sync with a reference DB
    ''' </summary>
    ''' <param name="pADOcn"></param>
    ''' <param name="pTable"></param>
    ''' <param name="pChamp"></param>
    ''' <param name="pADOcnReco"></param>
    ''' <param name="pTableReco"></param>
    ''' <param name="pChampSourceReco"></param>
    ''' <param name="pChampDestinationReco"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RecodeChamp(ByRef pADOcn As ADODB.Connection, ByVal pTable As String, ByVal pChamp As String _
                                       , ByRef pADOcnReco As ADODB.Connection, ByVal pTableReco As String _
                                       , Optional ByVal pChampSourceReco As String = "Source" _
                                       , Optional ByVal pChampDestinationReco As String = "Destination") As Boolean
        ' Rewrites a column in place: copies it into a temporary VARCHAR(255) column, drops the
        ' original, renames the copy back through RenommeChamp, then applies a mapping table read
        ' from a second connection. The column ends up as VARCHAR(255) under its old name.
        Dim Rs As New ADODB.Recordset

        pADOcn.Execute("ALTER TABLE " & pTable & " ADD COLUMN MG2Stmp" & pChamp & " VARCHAR(255)")
        pADOcn.Execute("UPDATE " & pTable & " SET MG2Stmp" & pChamp & "=" & pChamp)
        System.Windows.Forms.Application.DoEvents()

        pADOcn.Execute("ALTER TABLE " & pTable & " DROP COLUMN " & pChamp)

        RenommeChamp(pADOcn, pTable, "MG2Stmp" & pChamp, pChamp)

        ' Each mapping row runs one UPDATE in the order the rows come back, so mappings chain:
        ' with A→B then B→C, a value A ends as C; in the reverse order it ends as B.
        Rs.Open("SELECT " & pChampSourceReco & "," & pChampDestinationReco & " FROM " & pTableReco, pADOcnReco)
        Do While Not Rs.EOF
            ' Only rows whose current value equals the source code change; values without a
            ' mapping keep their text.
            pADOcn.Execute("UPDATE " & pTable & " SET " & pChamp & "='" & _
                           Objets.StrClean(Rs.Fields(pChampDestinationReco).Value.ToString) & "' WHERE " & pChamp & "='" & _
                           Objets.StrClean(Rs.Fields(pChampSourceReco).Value.ToString) & "'")
            System.Windows.Forms.Application.DoEvents()
            Rs.MoveNext()
        Loop

        RecodeChamp = True
    End Function
    ''' <summary>
    ''' Compare 2 tables - for dev only
    ''' </summary>
    ''' <param name="ADOcn1"></param>
    ''' <param name="ADOcn2"></param>
    ''' <param name="ReqSql1"></param>
    ''' <param name="ReqSql2"></param>
    ''' <param name="ChampCle"></param>
    ''' <param name="ChampCleWhere"></param>
    ''' <param name="ChampTitre"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DiffTables(ByVal ADOcn1 As ADODB.Connection, ByVal ADOcn2 As ADODB.Connection, ByVal ReqSql1 As String, ByVal ReqSql2 As String _
                                    , ByVal ChampCle As String, ByVal ChampCleWhere As String, ByVal ChampTitre As String) As String
        Dim RetourErreur As String = False
        Dim Rs1 As New ADODB.Recordset
        Dim Rs2 As New ADODB.Recordset
        Dim i As Integer
        Dim vDiff As String = ""

        ' Each row of ReqSql1 is looked up in ReqSql2 by its key: ChampCleWhere = the row's ChampCle
        ' value is added to ReqSql2's WHERE. One line per missing row or differing field, titled by
        ' ChampTitre; "False" when nothing differs. Rows found only by ReqSql2 are not reported.
        Rs1.Open(ReqSql1, ADOcn1)
        Do While Not Rs1.EOF
            ' Example: ReqSql2 "SELECT * FROM T WHERE Actif=1", ChampCleWhere Code and key X1 give
            ' SELECT * FROM T WHERE Actif=1 AND Code='X1', the key passing through
            ' Objets.StrClean. The WHERE test ignores case but needs a space on both sides.
            Rs2.Open(ReqSql2 & If(ReqSql2.ToUpper.Contains(" WHERE "), " AND ", " WHERE ") & ChampCleWhere & "='" & Objets.StrClean(Rs1.Fields(ChampCle).Value) & "'", ADOcn2)
            If Rs2.EOF Then
                vDiff = vDiff & FGetStr(Rs1, ChampTitre) & " : absent" & vbCrLf
            Else
                For i = 0 To Rs1.Fields.Count - 1
                    ' Values are compared as strings through FGetStr; fields absent from the
                    ' second result are skipped rather than reported.
                    If FieldExists(Rs2, Rs1.Fields(i).Name) AndAlso FGetStr(Rs1, Rs1.Fields(i).Name) <> FGetStr(Rs2, Rs1.Fields(i).Name) Then
                        vDiff = vDiff & FGetStr(Rs1, ChampTitre) & " : " & Rs1.Fields(i).Name & " '" & FGetStr(Rs1, Rs1.Fields(i).Name) & "' <> '" & FGetStr(Rs2, Rs1.Fields(i).Name) & "'" & vbCrLf
                    End If
                Next
            End If
            Rs2.Close()
            Rs1.MoveNext()
        Loop
        Rs1.Close()
        If vDiff <> "" Then RetourErreur = vDiff

        Return RetourErreur

    End Function
    ''' <summary>
    ''' Add index for not changing Access Table structure
    ''' </summary>
    ''' <param name="ADOcn"></param>
    ''' <param name="pTable"></param>
    ''' <param name="pNomIndex"></param>
    ''' <param name="pChamps"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function AddIndex_Access(ByRef ADOcn As ADODB.Connection, ByVal pTable As String, ByVal pNomIndex As String, ByVal pChamps As String, Optional UseMultiThread As Boolean = False) As Boolean
        Try
            ' Index and table names are bracketed; pChamps is inserted as given, e.g. "[A], [B]".
            Dim Req As String = "CREATE INDEX [" & pNomIndex & "] ON " & "[" & pTable & "]" & " (" & pChamps & ")"

            ' Static keeps the last background handle across all calls of this method. With
            ' UseMultiThread at most one index is built in the background at a time; while it is
            ' still running, the next one is built synchronously on the caller's thread.
            Static t As IAsyncResult = Nothing

            If Not UseMultiThread Then
                ADOcn.Execute(Req)
            Else
                If t Is Nothing OrElse t.IsCompleted Then
                    ' A background failure does not reach this Try; it shows only in the shared
                    ' LastErrorString and Background_Execute_Return.
                    t = Background_Execute.BeginInvoke(ADOcn, Req, Nothing, Nothing)
                Else
                    ADOcn.Execute(Req)
                End If
            End If
            Return True

        Catch ex As Exception
            LastErrorNum = Err.Number
            LastErrorString = Err.Description
            LastErrorSource = Err.Source

            Return False
        End Try
    End Function
    ''' <summary>
    ''' Transfert the output DataSet in DB
    ''' </summary>
    ''' <param name="pDS"></param>
    ''' <param name="pADOcn"></param>
    ''' <param name="pDeleteBefore"></param>
    ''' <param name="pPrgBarGlobal"></param>
    ''' <param name="pPrgBarEtape"></param>
    ''' <remarks></remarks>
    Public Shared Sub DataSetToDB(ByVal pDS As System.Data.DataSet, _
                                  ByVal pADOcn As ADODB.Connection, _
                                  Optional ByVal pDeleteBefore As Boolean = False, _
                                  Optional ByVal pPrgBarGlobal As System.Windows.Forms.ProgressBar = Nothing, _
                                  Optional ByVal pPrgBarEtape As System.Windows.Forms.ProgressBar = Nothing)
        ' With only the global bar, its Maximum is the total row count of all tables and each
        ' table keeps advancing it: tables of 10, 20 and 5 rows give 35. With a step bar, the
        ' global Maximum is the table count and the step bar is reset for each table.
        Dim vTblCount As Integer
        Dim vTotalRowCount As Long

        Dim i As Integer
        If pPrgBarGlobal IsNot Nothing Then
            pPrgBarGlobal.Value = 0
            If pPrgBarEtape Is Nothing Then
                vTotalRowCount = 0
                For vTblCount = 0 To pDS.Tables.Count - 1
                    vTotalRowCount = vTotalRowCount + pDS.Tables(vTblCount).Rows.Count
                Next
                pPrgBarGlobal.Maximum = vTotalRowCount
            Else
                pPrgBarGlobal.Maximum = pDS.Tables.Count
            End If
        End If
        For i = 0 To pDS.Tables.Count - 1
            If pPrgBarEtape Is Nothing Then
                ' pInitPrgBar False lets each table continue the count of the shared global bar;
                ' the step-bar call below passes True so that bar restarts per table.
                DataTableToDB(pDS.Tables(i), pADOcn, pDeleteBefore, , , pPrgBarGlobal, False)
            Else
                DataTableToDB(pDS.Tables(i), pADOcn, pDeleteBefore, , , pPrgBarEtape, True)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Insert a DataTable in DB for Table that match the properties
    ''' </summary>
    ''' <param name="pDT"></param>
    ''' <param name="pADOcn"></param>
    ''' <param name="pDeleteBefore"></param>
    ''' <param name="pDeleteBeforeByRow"></param>
    ''' <param name="pKeyFieldForDeleteByRow"></param>
    ''' <param name="pPrgBar"></param>
    ''' <param name="pInitPrgBar"></param>
    ''' <param name="pUseTransaction"></param>
    ''' <remarks></remarks>
    Public Shared Sub DataTableToDB(ByRef pDT As System.Data.DataTable, _
                                  ByVal pADOcn As ADODB.Connection, _
                                  Optional ByVal pDeleteBefore As Boolean = False, _
                                  Optional ByVal pDeleteBeforeByRow As Boolean = False, _
                                  Optional ByVal pKeyFieldForDeleteByRow As String = "", _
                                  Optional ByVal pPrgBar As System.Windows.Forms.ProgressBar = Nothing, _
                                  Optional ByVal pInitPrgBar As Boolean = True, _
                                  Optional ByVal pUseTransaction As Boolean = False)
        Dim Rs As New ADODB.Recordset

        Dim cInsertInto As String = "", cValues As String = ""
        Dim cFirstPartOfDeleteFrom As String = ""
        Dim ltrValuesBefore(-1) As String, ltrValuesAfter(-1) As String, ltrKeyFields(-1) As String
        Dim mDeleteFrom As String = ""
        Dim cSqlRequest As String = ""
        Dim vCol As String
        Dim iCpt As Integer

        Dim vProgressBarIsDefined As Boolean

        Dim vDeleteBeforeByRow As Boolean

        ' Row-by-row deletion needs both the flag and a key list; with either missing it is off.
        vDeleteBeforeByRow = (pDeleteBeforeByRow AndAlso pKeyFieldForDeleteByRow <> "")
        vProgressBarIsDefined = (pPrgBar IsNot Nothing)

        Dim vPrgBarMaxValue As Long = 0
        Dim l As New Collection
        ' One Try covers the whole load, so any failure, a background insert failure included, is
        ' rethrown with cSqlRequest, which holds a step label or the last SQL built.
        Try

            Dim NbRec As Integer
            Dim r As DataRowCollection
            Dim iRow As Integer, iCol As Integer, xColl As Integer
            Dim str As String

            cSqlRequest = "Avant accès table"
            Dim vTableName As String = pDT.TableName

            If pUseTransaction Then
                cSqlRequest = "START TRANSACTION"
                ' Transaction control is plain SQL on this connection, and the background inserts
                ' are sent on the same connection object.
                pADOcn.Execute("BEGIN TRANSACTION")
            End If

            cSqlRequest = "DELETE"
            ' When a transaction is used, this full delete happens inside it, so a rollback
            ' restores the rows.
            If pDeleteBefore Then pADOcn.Execute("DELETE FROM [" & vTableName & "]")

            cSqlRequest = "Recup colonnage"
            'On ne récupère que les colonnes de la TABLE (si le DataTable a + de col : ignorées !!) :
            Rs.Open("SELECT * FROM [" & vTableName & "] WHERE 1=2", pADOcn)
            ' Column list = table columns that also exist in the DataTable, in table order; extra
            ' DataTable columns are ignored. The empty recordset from WHERE 1=2 also supplies the
            ' field types used to format values.
            For iCpt = 0 To Rs.Fields.Count - 1
                vCol = Rs.Fields(iCpt).Name
                Try
                    ' The empty Catch drops a column whose check raises, leaving it out of the
                    ' INSERT.
                    If pDT.Columns.Contains(vCol) Then l.Add(vCol)
                Catch ex As Exception
                End Try
            Next

            Dim mSB As New Text.StringBuilder
            ' Example: table T with columns Id and Nom gives "INSERT INTO [T] ([Id], [Nom]) VALUES
            ' (".
            mSB.Append("INSERT INTO [")
            mSB.Append(vTableName)
            mSB.Append("] (")
            For NbRec = 1 To l.Count
                mSB.Append("[")
                mSB.Append(l.Item(NbRec))
                mSB.Append("], ")
            Next
            cInsertInto = mSB.ToString
            cInsertInto = Left(cInsertInto, Len(cInsertInto) - 2)
            cInsertInto = cInsertInto & ") VALUES ("

            ' Prepares a prefix and suffix per key. With keys "Id, Code", Id numeric and Code
            ' text, a row gives DELETE FROM [T] WHERE 1=1  AND [Id]=5 AND [Code]='X'; key names
            ' are trimmed after the split.
            If vDeleteBeforeByRow Then
                cFirstPartOfDeleteFrom = "DELETE FROM [" & vTableName & "] WHERE 1=1 "
                ltrValuesBefore = pKeyFieldForDeleteByRow.Split(","c)
                ltrValuesAfter = pKeyFieldForDeleteByRow.Split(","c)
                ltrKeyFields = pKeyFieldForDeleteByRow.Split(","c)
                For iCol = 0 To ltrValuesBefore.Length - 1
                    vCol = ltrValuesBefore(iCol).Trim
                    ltrKeyFields(iCol) = vCol
                    ltrValuesBefore(iCol) = " AND [" & vCol & "]="
                    ' Each key field has to exist in the table: Rs.Fields(vCol) raises otherwise,
                    ' which ends the load.
                    Select Case Rs.Fields(vCol).Type
                        Case 200, 129, 201, 203, 202, 130, 8192, 8, 135, 205, 138, 204, 12, 7, 133, 134  'Chaînes, binaires, dates : entre quotes
                            ltrValuesBefore(iCol) = ltrValuesBefore(iCol) & "'"
                            ltrValuesAfter(iCol) = "'"
                        Case Else
                            ltrValuesAfter(iCol) = ""
                    End Select
                Next
            End If

            r = pDT.Rows

            NbRec = r.Count
            If vProgressBarIsDefined Then
                ' With pInitPrgBar False, as DataSetToDB passes for a shared global bar, the bar
                ' keeps its value and maximum, and the cap below stops it at that maximum.
                If pInitPrgBar Then
                    pPrgBar.Value = 0
                    pPrgBar.Maximum = NbRec
                End If
                vPrgBarMaxValue = pPrgBar.Maximum
            End If

            LastErrorString = ""
            ' Starting at Ok lets the first wait pass immediately and clears any state left in
            ' these shared fields by earlier calls.
            Background_Execute_Return = enBackground_Execute_Return.Ok
            For iRow = 0 To NbRec - 1
                If vDeleteBeforeByRow AndAlso pKeyFieldForDeleteByRow <> "" Then
                    mDeleteFrom = cFirstPartOfDeleteFrom
                    For iCol = 0 To ltrValuesBefore.Length - 1
                        ' Key values come from the row's ToString passed through Objets.StrClean
                        ' and get the quote suffix chosen above for their type.
                        mDeleteFrom = mDeleteFrom & ltrValuesBefore(iCol) & Objets.StrClean(r(iRow)(ltrKeyFields(iCol)).ToString) & ltrValuesAfter(iCol)
                    Next
                    pADOcn.Execute(mDeleteFrom)
                End If

                ' A fresh builder per row holds only that row's values.
                mSB = New Text.StringBuilder
                'Pour tous les champs de valeurs :
                For xColl = 1 To l.Count   'On numérote les champ en base colonne à partir de 1 alors de 0 pour les lignes !
                    vCol = l.Item(xColl)

                    Select Case Rs.Fields(vCol).Type

                        ' Date values become quoted text from ToString through StrClean, which
                        ' follows the current culture, or NULL when empty or when reading fails.
                        Case 7, 133, 134       'Date, DBDate, DBTime
                            Try
                                str = Objets.StrClean(r(iRow)(vCol).ToString)
                                If str <> "" Then
                                    mSB.Append("'")
                                    mSB.Append(str)
                                    mSB.Append("',")
                                Else
                                    mSB.Append("NULL,")
                                End If
                            Catch ex As Exception
                                mSB.Append("NULL,")
                            End Try

                        ' Strings, binaries and timestamps are quoted; a null value gives '' since
                        ' DBNull.ToString is empty. If reading fails after the opening quote, "',"
                        ' still closes it, giving ''.
                        Case 200, 129, 201, 203, 202, 130, 8192, 8, 135, 205, 138, 204, 12         'Chaînes, binaires, DBTimeStamp...
                            Try
                                mSB.Append("'")
                                mSB.Append(Objets.StrClean(r(iRow)(vCol).ToString))
                                mSB.Append("',")
                            Catch ex As Exception
                                mSB.Append("',")
                            End Try

                        Case Else                'Int, numeric...

                            Try
                                ' Numbers go through Objets.ValClean; if that fails only the comma
                                ' is written, leaving an empty value slot.
                                mSB.Append(Objets.ValClean(r(iRow)(vCol).ToString, False, True))
                                mSB.Append(",")
                            Catch ex As Exception
                                mSB.Append(",")
                            End Try
                    End Select

                Next
                cValues = mSB.ToString
                ' Drops the last comma and closes with ") ;".
                cValues = Left(cValues, Len(cValues) - 1)
                cValues = cValues & ") ;"

                cSqlRequest = cInsertInto & cValues

                ' Waits for the previous background insert while pumping UI messages, then raises
                ' its failure before this row is dispatched. The message pairs that earlier
                ' failure with this row's statement as LastInsert.
                While Background_Execute_Return = enBackground_Execute_Return.Running
                    System.Windows.Forms.Application.DoEvents()
                End While
                If Background_Execute_Return = enBackground_Execute_Return.Failed Then
                    Throw New Exception(LastErrorString & ControlChars.NewLine & "LastInsert : " & cSqlRequest)
                End If

                ' Set here, not only in the worker, so the next wait cannot pass before it starts.
                Background_Execute_Return = enBackground_Execute_Return.Running
                ' The statement runs on a thread-pool thread while this loop goes on to build the
                ' next row.
                Background_Execute.BeginInvoke(pADOcn, cSqlRequest, Nothing, Nothing)

                ' The bar is never pushed past the maximum read at the start, which matters when
                ' several tables share one bar.
                If vProgressBarIsDefined AndAlso pPrgBar.Value < vPrgBarMaxValue Then
                    pPrgBar.Value += 1
                    System.Windows.Forms.Application.DoEvents()
                End If

            Next

            ' After the last row, waits for the final insert and raises its failure, so no insert
            ' is still running when the method commits or returns.
            While Background_Execute_Return = enBackground_Execute_Return.Running
                System.Windows.Forms.Application.DoEvents()
            End While
            If Background_Execute_Return = enBackground_Execute_Return.Failed Then
                Throw New Exception(LastErrorString & ControlChars.NewLine & "LastInsert : " & cSqlRequest)
            End If

            Rs.Close()

            ' Any message left by the worker is raised as well, even when the status is not
            ' Failed.
            If LastErrorString <> "" Then Throw New Exception(LastErrorString & ControlChars.NewLine & "LastInsert : " & cSqlRequest)

            If pUseTransaction Then
                cSqlRequest = "COMMIT TRANSACTION"
                pADOcn.Execute("COMMIT TRANSACTION")
            End If

        Catch ex As Exception

            ' Rollback errors are swallowed so the original failure is the one rethrown, wrapped
            ' with the last request text and kept as inner exception.
            If pUseTransaction Then
                Try
                    pADOcn.Execute("ROLLBACK TRANSACTION")
                Catch ex2 As Exception
                End Try
            End If

            Throw New Exception(ex.Message & ControlChars.NewLine & "LastInsert : " & cSqlRequest, ex)
        End Try

    End Sub

#End Region

#Region "SQL Server 2005+ Extract"

    ''' <summary>
    ''' Convert the given requested SQL to a DataTable
    ''' </summary>
    ''' <param name="pReqSql"></param>
    ''' <param name="pADOCn"></param>
    ''' <param name="pTableName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function QueryToDataTable(ByVal pReqSql As String, ByVal pADOCn As ADODB.Connection, Optional ByVal pTableName As String = "") As System.Data.DataTable
        ' Column types come from the first row: each field's value type, or Object when the result
        ' is empty or the first value is null. Example: a first row Id=5, Nom=null gives an Int32
        ' column and an Object column.
        Dim Rs As New ADODB.Recordset

        Rs.Open(pReqSql, pADOCn)

        Dim dt As New System.Data.DataTable

        If pTableName <> "" Then dt.TableName = pTableName

        ' Filled field by field: OleDbDataAdapter.Fill from an ADO recordset needs OLE DB, which Mono lacks.
        For Each f As ADODB.Field In Rs.Fields
            dt.Columns.Add(f.Name, If(Rs.EOF OrElse IsDBNull(f.Value), GetType(Object), f.Value.GetType))
        Next
        Do While Not Rs.EOF
            ' The field values, in field order, form one object array per row, matching the column
            ' order created above.
            dt.Rows.Add((From f As ADODB.Field In Rs.Fields Select f.Value).ToArray)
            Rs.MoveNext()
        Loop

        Rs.Close()

        Return dt
    End Function
    ''' <summary>
    ''' Extract a CSV from the given requested SQL
    ''' </summary>
    ''' <param name="pADOCn"></param>
    ''' <param name="pReqSQL"></param>
    ''' <param name="pBaseFileName"></param>
    ''' <param name="pSavePath"></param>
    ''' <param name="pFileName"></param>
    ''' <param name="pEncoding"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ReqToCSV(ByVal pADOCn As ADODB.Connection, _
                                    ByVal pReqSQL As String, _
                                    Optional ByVal pBaseFileName As String = "", _
                                    Optional ByVal pSavePath As String = "C:\Temp", _
                                    Optional ByVal pFileName As String = "", _
                                    Optional ByVal pEncoding As System.Text.Encoding = Nothing) As String
        ' An empty result raises instead of writing a header-only file; the save folder is created
        ' when missing.
        Dim dt As System.Data.DataTable = QueryToDataTable(pReqSQL, pADOCn)
        If dt.Rows.Count = 0 Then Throw New Exception("Pas de résultat!")

        If Not IO.Directory.Exists(pSavePath) Then IO.Directory.CreateDirectory(pSavePath)

        Dim cFichier As String = ""
        ' Without pFileName the name is <path>\<base>_yyyyMMddHHmm.csv from the local clock. A
        ' given name without a dot gets .csv, and one without \ or / is placed in pSavePath:
        ' "rapport" becomes C:\Temp\rapport.csv with the default path.
        If pFileName = "" Then
            cFichier = pSavePath & "\" & pBaseFileName & "_" & Now.ToString("yyyyMMddHHmm") & ".csv"
        Else
            cFichier = pFileName
            If Not cFichier.Contains(".") Then cFichier = cFichier & ".csv"
            If Not (cFichier.Contains("\") OrElse cFichier.Contains("/")) Then
                cFichier = pSavePath & "\" & cFichier
            End If
        End If

        ' Without pEncoding, Text.Encoding.Default is used.
        Dim vEncoding As System.Text.Encoding = Text.Encoding.Default
        If pEncoding IsNot Nothing Then vEncoding = pEncoding

        ' False in the constructor overwrites any existing file; the Finally disposes the writer
        ' even when writing fails.
        Dim vStreamWriter As New StreamWriter(cFichier, False, vEncoding)
        Try
            ' Writes with ";" as separator and True as the last argument of
            ' Objets.WriteDataTableInFile.
            Objets.WriteDataTableInFile(dt, vStreamWriter, ";", True)

        Finally
            If vStreamWriter IsNot Nothing Then vStreamWriter.Dispose()

        End Try

        Return cFichier

    End Function
    ''' <summary>
    ''' Extract From Sql Server 2005+ to file a blob column as ADO
    ''' </summary>
    ''' <param name="pCnx"></param>
    ''' <param name="pSQLRequest"></param>
    ''' <param name="pFileFullPath"></param>
    ''' <remarks></remarks>
    Public Shared Sub SqlBlob2File(ByVal pCnx As ADODB.Connection, ByVal pSQLRequest As String, ByVal pFileFullPath As String)
        Dim s As New ADODB.Stream
        ' Type 1 is ADO's adTypeBinary, so the field's bytes are written unchanged.
        s.Type = 1

        s.Open()

        Dim r As New ADODB.Recordset
        ' Client cursor (3) opened static (3) with optimistic locking (3), which gives a real
        ' RecordCount instead of -1 for the test below.
        r.CursorLocation = 3
        r.Open(pSQLRequest, pCnx, 3, 3)

        ' Only the first field of the first row is saved; an empty result creates no file, and
        ' SaveToFile option 2 overwrites an existing one.
        If r.RecordCount > 0 Then
            s.Write(r.Fields(0).Value)
            s.SaveToFile(pFileFullPath, 2)
        End If

        s.Close()
        r.Close()

        s = Nothing
        r = Nothing
    End Sub

#End Region

End Class
