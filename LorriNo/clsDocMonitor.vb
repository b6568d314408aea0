' Records which documents of form type 149 are open, one row per opening in the user table
' @IXVINOR_DocOuverts, so that opening a document already open elsewhere can be reported or
' blocked. Init sets up the shared SAP UI application, DI company and optional ADO connection. It
' may create the table through CheckInstall, stores the two actions, starts the refresh timer and
' purges rows left by dead local processes. UI events add a row when a document loads (WriteOpen)
' and delete it on close or on two menus (WriteClose). Each timer tick runs AutoActu, which
' deletes this process's "SAP" rows and writes them again. GetOpenState reads the table back, and
' every query runs through ADOcnx or a DI Recordset depending on UseADOcnx.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports ObsaTix.Objets

''' <summary>
''' Every member is Shared, so there is one monitor state per process. Init must run before the
''' other methods because they use SBOcomp or ADOcnx.
''' </summary>
Public Class clsDocMonitor
    ''' <summary>
    ''' Minuteur pour détecter les documents ouverts
    ''' </summary>
    Public Shared WithEvents TimerAutoActu As System.Windows.Forms.Timer = Nothing

    ''' <summary>
    ''' Instance companywrapper SBO Addon
    ''' </summary>
    Public Shared SBOcomp As SAPbobsCOM.Company = Nothing

    ''' <summary>
    ''' Instance application SBO Addon
    ''' </summary>
    Public Shared WithEvents SBOapp As SAPbouiCOM.Application

    ''' <summary>
    ''' Permet d'utiliser une connexion ADO XCost au lieu du DIApi 
    ''' </summary>
    Public Shared UseADOcnx As Boolean = False

    ''' <summary>
    ''' Connexion ADO XCost
    ''' </summary>
    Public Shared ADOcnx As ADODB.Connection

    ''' <summary>
    ''' Nom de l'application 
    ''' </summary>
    Public Shared AppName As String = System.Windows.Forms.Application.ProductName

    ''' <summary>
    ''' Actions possibles à l'ouverture dans SAP d'un document déjà ouvert dans SAP
    ''' </summary>
    Public Enum en_TypeAction
        ''' <summary>
        ''' The check in SBOapp_FormDataEvent is skipped entirely for this setting.
        ''' </summary>
        Ignore = 0
        ''' <summary>
        ''' A message box is shown, but the document is still recorded as open and item "1" stays
        ''' enabled.
        ''' </summary>
        Informe = 1
        ''' <summary>
        ''' A message box is shown, item "1" is disabled and WriteOpen is not called for this form.
        ''' </summary>
        Bloque = 2
    End Enum

    ''' <summary>
    ''' Action à l'ouverture dans SAP d'un document déjà ouvert dans SAP
    ''' </summary>
    Public Shared ActionOuvertureSAP_DevisDejaOuvertDansSAP As en_TypeAction = en_TypeAction.Ignore

    ''' <summary>
    ''' Action à l'ouverture dans SAP d'un document déjà ouvert dans autre appli
    ''' </summary>
    Public Shared ActionOuvertureSAP_DevisDejaOuvertDansAutre As en_TypeAction = en_TypeAction.Ignore

    ''' <summary>
    ''' Vérifie la présence de la table et des UDFs indispensable au bon fonctionnement de clsDocMonitor et les crée si nécessaire
    ''' </summary>
    ''' <remarks>juste besoin SBOcomp</remarks>
    Public Shared Function CheckInstall() As Boolean
        ' The result is True only if at least one table or field was created, and False when
        ' everything already existed. A failed index creation does not change it.
        CheckInstall = False
        ' Falls back to SBOTools.SBOcomp so this can run even before Init has set the company.
        If SBOcomp Is Nothing Then SBOcomp = SBOTools.SBOcomp
        ' Receives the DI error code from each Add; any nonzero value means failure.
        Dim Rep As Long

        Dim UDT As SAPbobsCOM.UserTablesMD
        Dim UDF As SAPbobsCOM.UserFieldsMD 'Objet User Fields Multi

        '------- DocOuverts

        If Not SBOTools.UDTExists("IXVINOR_DocOuverts") Then
            ' The table is created before the fields because every field below targets it. A
            ' failure throws, so no field is attempted.
            UDT = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            UDT.TableName = "IXVINOR_DocOuverts"
            UDT.TableDescription = "Documents ouverts"
            ' A no-object user table gets Code and Name columns, which WriteOpen fills with the
            ' same padded number.
            UDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject

            Rep = UDT.Add()
            If Rep <> 0 Then Throw New Exception("Impossible de créer la table IXVINOR_DocOuverts : " & SBOcomp.GetLastErrorDescription)
            ' Each metadata object is released before the next one is requested from the DI API.
            Runtime.InteropServices.Marshal.ReleaseComObject(UDT)
            CheckInstall = True
        End If

        ' Each field is checked on its own, so a partly installed table gets completed. The DI API
        ' exposes field "AppName" as column U_AppName, which the SQL below uses.
        If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "AppName") Then
            UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_DocOuverts"
            UDF.Name = "AppName"
            UDF.Description = "Application"
            ' Every field is Alpha 250, so numbers and dates are stored as text. This is why
            ' WriteOpen quotes every value and ClearInexistantProcess converts ProcessID back with
            ' CLng.
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.EditSize = 250

            Rep = UDF.Add()
            If Rep <> 0 Then Throw New Exception("Impossible de créer le champ 'AppName' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            CheckInstall = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "HostName") Then
            UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_DocOuverts"
            UDF.Name = "HostName"
            UDF.Description = "Poste"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.EditSize = 250

            Rep = UDF.Add()
            If Rep <> 0 Then Throw New Exception("Impossible de créer le champ 'HostName' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            CheckInstall = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "ProcessID") Then
            UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_DocOuverts"
            ' Holds the Windows process id of the writer, which ClearForProcess and
            ' ClearInexistantProcess match on.
            UDF.Name = "ProcessID"
            UDF.Description = "ProcessID"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.EditSize = 250

            Rep = UDF.Add()
            If Rep <> 0 Then Throw New Exception("Impossible de créer le champ 'ProcessID' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            CheckInstall = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "LoginWin") Then
            UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_DocOuverts"
            UDF.Name = "LoginWin"
            UDF.Description = "Login Windows"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.EditSize = 250

            Rep = UDF.Add()
            If Rep <> 0 Then Throw New Exception("Impossible de créer le champ 'LoginWin' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            CheckInstall = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "LoginSBO") Then
            UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_DocOuverts"
            UDF.Name = "LoginSBO"
            UDF.Description = "Login SAP"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.EditSize = 250

            Rep = UDF.Add()
            If Rep <> 0 Then Throw New Exception("Impossible de créer le champ 'LoginSBO' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            CheckInstall = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "Series") Then
            UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_DocOuverts"
            UDF.Name = "Series"
            UDF.Description = "Souche"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.EditSize = 250

            Rep = UDF.Add()
            If Rep <> 0 Then Throw New Exception("Impossible de créer le champ 'Series' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            CheckInstall = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "DocNum") Then
            UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_DocOuverts"
            UDF.Name = "DocNum"
            UDF.Description = "Numero"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.EditSize = 250

            Rep = UDF.Add()
            If Rep <> 0 Then Throw New Exception("Impossible de créer le champ 'DocNum' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            CheckInstall = True
        End If

        ' FirstSeen and LastSeen are text too. The DATEDIFF filters in ClearOlderThan and
        ' GetOpenState rely on SQL Server converting the "yyyy-MM-dd HH:mm:ss" text that WriteOpen
        ' writes.
        If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "FirstSeen") Then
            UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_DocOuverts"
            UDF.Name = "FirstSeen"
            UDF.Description = "FirstSeen"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.EditSize = 250

            Rep = UDF.Add()
            If Rep <> 0 Then Throw New Exception("Impossible de créer le champ 'FirstSeen' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            CheckInstall = True
        End If
        If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "LastSeen") Then
            UDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_DocOuverts"
            UDF.Name = "LastSeen"
            UDF.Description = "LastSeen"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.EditSize = 250

            Rep = UDF.Add()
            If Rep <> 0 Then Throw New Exception("Impossible de créer le champ 'LastSeen' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            CheckInstall = True
        End If

        ' An index on DocNum serves the lookups by document number. A failure is only shown in the
        ' status bar and does not throw, since queries still work without it.
        If Not SBOTools.IndexExists("IXVINOR_DocOuverts", "ixDocNum") Then
            Rep = SBOTools.CreateIndex("IXVINOR_DocOuverts", "ixDocNum", "DocNum", False)
            If Rep <> 0 Then SBOTools.SetStatusBarMessage(AppName & " : Création de l'index @IXVINOR_DocOuverts.ixDocNum impossible. Performances réduites. " & SBOcomp.GetLastErrorDescription, CType(20, SAPbouiCOM.BoMessageTime), True)
        End If

    End Function


    ''' <summary>
    ''' Ecriture dans la table UDT d'un document ouvert
    ''' </summary>
    ''' <param name="pAppName">le nom de l'application où est ouvert le document</param>
    ''' <param name="pSeries">La souche du document</param>
    ''' <param name="pDocNum">Le numéro du document</param>
    Public Shared Sub WriteOpen(ByVal pAppName As String, ByVal pSeries As Long, ByVal pDocNum As Long)
        ' ----------------------------------------------------------------------------
        ' --- ADO ---
        Dim lSQL As String

        ' --- DI ---
        Dim lRSet As SAPbobsCOM.Recordset

        'génération de l'ordre
        lSQL = "begin tran" & vbCrLf & _
                        "declare @NextCode as varchar(8) ;" & vbCrLf & _
                        "select @NextCode=cast(coalesce(Max(cast(Code as int)),0)+1 as varchar(8)) FROM [@IXVINOR_DocOuverts] WITH (UPDLOCK, HOLDLOCK) ; " & vbCrLf & _
                        "select @NextCode=stuff('00000000',9-len(@NextCode),len(@NextCode),@NextCode) ; " & vbCrLf & _
                        "insert into [@IXVINOR_DocOuverts] (Code,Name, U_AppName, U_HostName,U_ProcessID, U_LoginWin, U_LoginSBO, U_Series, U_DocNum, U_FirstSeen, U_LastSeen) " & _
                        "VALUES (@NextCode, @NextCode, '" & StrClean(pAppName) & "', '" & StrClean(System.Environment.MachineName) & "', '" & System.Diagnostics.Process.GetCurrentProcess.Id.ToString & "', '" & StrClean(System.Environment.UserName) & "', '" & StrClean(SBOcomp.UserName) & "', '" & pSeries.ToString & "', '" & pDocNum.ToString & "', '" & StrClean(Format(System.DateTime.Now, "yyyy-MM-dd HH:mm:ss")) & "', '" & StrClean(Format(System.DateTime.Now, "yyyy-MM-dd HH:mm:ss")) & "' ) ;" & vbCrLf & _
                        "commit"
        'éxécution de l'ordre
        If UseADOcnx Then
            ' The batch above is sent as one command with its own transaction. The next Code is
            ' the highest numeric Code plus one, read under UPDLOCK and HOLDLOCK so that two
            ' concurrent inserts cannot take the same value. STUFF then pads it to eight
            ' characters: a max of 41 gives '42', and 9-2=7 places it at characters 7-8 of
            ' '00000000', giving '00000042'. Every existing Code must therefore be numeric text.
            ' FirstSeen and LastSeen both receive the current client time.
            ADOcnx.Execute(lSQL)
        Else
            ' DI path: the same text runs through a Recordset, which is released at once because
            ' nothing is read back.
            lRSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            lRSet.DoQuery(lSQL)
            Runtime.InteropServices.Marshal.ReleaseComObject(lRSet)
        End If
    End Sub

    ''' <summary>
    ''' Mise à jour dans la table UDT d'un document ouvert
    ''' </summary>
    ''' <param name="pAppName">le nom de l'application où est ouvert le document</param>
    ''' <param name="pSeries">La souche du document</param>
    ''' <param name="pDocNum">Le numéro du document</param>
    Public Shared Sub WriteUpdate(ByVal pAppName As String, ByVal pSeries As Long, ByVal pDocNum As Long)
        ' ----------------------------------------------------------------------------
        ' --- ADO ---
        Dim lSQL As String

        ' --- DI ---
        Dim lRSet As SAPbobsCOM.Recordset

        'génération de l'ordre
        lSQL = "UPDATE [@IXVINOR_DocOuverts] SET U_LastSeen='" & StrClean(Format(System.DateTime.Now, "yyyy-MM-dd HH:mm:ss")) & "' WHERE U_DocNum='" & pDocNum.ToString & "'"
        ' An empty pAppName leaves the application out, so rows of every application for that
        ' number get refreshed.
        If pAppName <> "" Then
            lSQL += " AND U_AppName='" & StrClean(pAppName) & "'"
        End If
        ' Any negative pSeries acts as a wildcard here, while WriteClose treats only -1 that way.
        ' Only LastSeen changes, which keeps a row inside the freshness window of GetOpenState and
        ' ClearOlderThan.
        If pSeries >= 0 Then
            lSQL += " AND U_Series='" & pSeries.ToString & "'"
        End If

        'éxécution de l'ordre
        If UseADOcnx Then
            ' Same dual execution path as WriteOpen.
            ADOcnx.Execute(lSQL)
        Else
            lRSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            lRSet.DoQuery(lSQL)
            Runtime.InteropServices.Marshal.ReleaseComObject(lRSet)
        End If
    End Sub


    ''' <summary>
    ''' Suppression dans la table UDT d'un document ouvert
    ''' </summary>
    ''' <param name="pSeries">La souche du document</param>
    ''' <param name="pDocNum">Le numéro du document</param>
    Public Shared Sub WriteClose(ByVal pSeries As Long, ByVal pDocNum As Long, Optional ByVal pAppName As String = "")
        ' --- ADO ---
        Dim lSQL As String

        ' --- DI ---
        Dim lRSet As SAPbobsCOM.Recordset

        'génération de l'ordre
        lSQL = "DELETE FROM [@IXVINOR_DocOuverts] WHERE U_DocNum='" & pDocNum.ToString & "'"
        ' Only exactly -1 drops the series filter; any other value, even a negative one, is
        ' compared as text.
        If pSeries <> -1 Then
            lSQL += " AND U_Series='" & pSeries.ToString & "'"
        End If
        ' The DocNum filter always applies. Without pAppName, rows for that number in every
        ' application are deleted, and rows from other processes or users are deleted too, because
        ' ProcessID is not part of the filter.
        If pAppName <> "" Then
            lSQL += " AND U_AppName='" & StrClean(pAppName) & "'"
        End If

        'éxécution de l'ordre
        If UseADOcnx Then
            ' Same dual execution path as WriteOpen.
            ADOcnx.Execute(lSQL)
        Else
            lRSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            lRSet.DoQuery(lSQL)
            Runtime.InteropServices.Marshal.ReleaseComObject(lRSet)
        End If
    End Sub

    ''' <summary>
    ''' Suppression des UDT associé à un certain numéro de process 
    ''' </summary>
    ''' <param name="pID">L'ID du process concerné</param>
    ''' <param name="pOnlyAppName">Pour ne purger que ce qui concerne cette appli</param>
    Public Shared Sub ClearForProcess(ByVal pID As Long, Optional ByVal pOnlyAppName As String = "")
        ' --- ADO ---
        Dim lSQL As String

        ' --- DI ---
        Dim lRSet As SAPbobsCOM.Recordset

        'génération de l'ordre
        lSQL = "DELETE FROM [@IXVINOR_DocOuverts] WHERE U_ProcessID='" & pID.ToString & "'"
        ' Without pOnlyAppName, every row of that process id is deleted, whatever application
        ' wrote it.
        If pOnlyAppName <> "" Then
            lSQL += " AND U_AppName='" & StrClean(pOnlyAppName) & "'"
        End If

        'éxécution de l'ordre
        If UseADOcnx Then
            ' Same dual execution path as WriteOpen.
            ADOcnx.Execute(lSQL)
        Else
            lRSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            lRSet.DoQuery(lSQL)
            Runtime.InteropServices.Marshal.ReleaseComObject(lRSet)
        End If

    End Sub

    ''' <summary>
    ''' Suppression des UDT associée au process qui appelle cette fonction
    ''' </summary>
    Public Shared Sub ClearForMyProcess(Optional ByVal pOnlyAppName As String = "")
        ' AutoActu passes "SAP" here, so rows this process wrote under other application names
        ' survive the purge.
        ClearForProcess(System.Diagnostics.Process.GetCurrentProcess.Id, pOnlyAppName)
    End Sub

    ''' <summary>
    ''' Suppression des UDT associés que des process inexistant 
    ''' </summary>
    Public Shared Sub ClearInexistantProcess()
        Dim lSQL As String
        ' Only rows from this machine and this Windows user are examined, because
        ' Process.GetProcessById can only see local processes. An id from another host would
        ' otherwise look dead.
        lSQL = "SELECT U_ProcessID FROM [@IXVINOR_DocOuverts] WHERE U_HostName='" + StrClean(System.Environment.MachineName) + "' AND U_LoginWin='" & StrClean(System.Environment.UserName) & "'"

        If UseADOcnx Then
            ' ADO path: the recordset is walked forward row by row.
            Dim lRSet As New ADODB.Recordset
            lRSet.Open(lSQL, ADOcnx)

            Dim lProcessID As Long
            While Not lRSet.EOF
                ' CLng throws on non-numeric ProcessID text, and that exception leaves this
                ' method.
                lProcessID = CLng(lRSet.Fields(0).Value)

                'retrouve le process
                Dim p As Process = Nothing
                ' GetProcessById throws when no process has that id. The empty Catch turns that
                ' into p = Nothing, which is then treated as dead.
                Try
                    p = Process.GetProcessById(lProcessID)
                Catch ex As Exception
                End Try

                If p Is Nothing OrElse p.HasExited Then
                    ' Deletes every row of that id through a separate command while this recordset
                    ' keeps iterating. A later row with the same id leads to a second DELETE that
                    ' matches nothing.
                    ClearForProcess(lProcessID)
                End If

                lRSet.MoveNext()
            End While
            lRSet.Close()
        Else
            Dim lRSet As SAPbobsCOM.Recordset
            lRSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            lRSet.DoQuery(lSQL)

            Dim lProcessID As Long
            While Not lRSet.EoF
                ' DI path, with the same logic as the ADO loop above.
                lProcessID = CType(lRSet.Fields.Item(0).Value, Long)

                'retrouve le process
                Dim p As Process = Nothing
                Try
                    p = Process.GetProcessById(lProcessID)
                Catch ex As Exception
                End Try

                If p Is Nothing OrElse p.HasExited Then
                    ClearForProcess(lProcessID)
                End If

                lRSet.MoveNext()
            End While
            ' Released only after the loop, since the recordset is read until EoF.
            Runtime.InteropServices.Marshal.ReleaseComObject(lRSet)
        End If

    End Sub

    ''' <summary>
    ''' Suppression des UDT associé aux documents ouverts depuis plus de pSeconds secondes.
    ''' </summary>
    Public Shared Sub ClearOlderThan(ByVal pSeconds As Long)
        ' --- ADO ---
        Dim lSQL As String

        ' --- DI ---
        Dim lRSet As SAPbobsCOM.Recordset

        'génération de l'ordre
        lSQL = "DELETE FROM [@IXVINOR_DocOuverts] WHERE DATEDIFF(s,U_LastSeen,GetDate())>" & pSeconds.ToString

        'éxécution de l'ordre
        If UseADOcnx Then
            ' DATEDIFF uses the database server's clock (GetDate), while LastSeen comes from the
            ' client's DateTime.Now. With pSeconds = 60, rows last refreshed more than 60 server
            ' seconds ago are deleted.
            ADOcnx.Execute(lSQL)
        Else
            lRSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            lRSet.DoQuery(lSQL)
            Runtime.InteropServices.Marshal.ReleaseComObject(lRSet)
        End If
    End Sub

    ''' <summary>
    ''' Actualisation de l'état de tous les documents ouverts
    ''' </summary>
    Public Shared Sub AutoActu()
        ' Needs SBOapp to be set; Timer_Tick only calls this when it is.
        Dim Forms As SAPbouiCOM.Forms = SBOapp.Forms

        'Purge des documents ayant été ouverts par le process SAP d'où le paramètre "SAP"
        ClearForMyProcess("SAP")

        'vérifie tous les formulaires ouverts
        Dim Form As SAPbouiCOM.Form
        ' This process's "SAP" rows were just deleted and are now written again, one per
        ' qualifying form. After each tick FirstSeen and LastSeen equal the tick time and Codes
        ' keep growing. Forms closed since the last tick are left without a row.
        For i As Integer = 0 To Forms.Count - 1
            ' The Try sits inside the loop, so a form whose items "88" or "8" are missing or not
            ' numeric is skipped without stopping the others.
            Try
                Form = Forms.Item(i)
                If Form.TypeEx = "149" Then 'devis
                    ' Forms in any other mode, such as find or add, are not recorded.
                    If Form.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE OrElse Form.Mode = SAPbouiCOM.BoFormMode.fm_EDIT_MODE OrElse Form.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                        ' The combo value of item "88" is the series and the text of item "8" is
                        ' the number. An empty number makes the Long conversion throw, and the
                        ' form is then skipped by the Catch.
                        WriteOpen("SAP", CType(CType(Form.Items.Item("88").Specific, SAPbouiCOM.ComboBox).Value, Long), CType(CType(Form.Items.Item("8").Specific, SAPbouiCOM.EditText).Value, Long))
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread, so AutoActu runs between UI events.
    ''' Errors go to the status bar, and if that also fails, both exceptions are shown in a message
    ''' box.
    ''' </summary>
    Private Shared Sub Timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TimerAutoActu.Tick
        Try
            ' Ticks do nothing until Init or a caller has set SBOapp.
            If Not SBOapp Is Nothing Then
                AutoActu()
            End If
        Catch ex As Exception
            Try
                SBOTools.StatusBarSetText("clsDocMonitor : " & ex.Message & ex.StackTrace, CType(20, SAPbouiCOM.BoMessageTime), SAPbouiCOM.BoStatusBarMessageType.smt_Success)
            Catch ex2 As Exception
                MsgBox("clsDocMonitor : " & ex.Message & ex.StackTrace & "; " & ex2.Message & ex2.StackTrace)
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' rafraichissement automatique via un Timer Windows
    ''' </summary>
    ''' <param name="pSeconds">0 ou moins arretera le minuteur</param>
    Public Shared Sub SetTimerAutoActu(ByVal pSeconds As Integer)
        ' Zero or less only disables the timer and keeps the object. GetOpenState then still uses
        ' its last Interval as the freshness window.
        If pSeconds <= 0 Then
            If TimerAutoActu IsNot Nothing Then TimerAutoActu.Enabled = False
            Exit Sub
        End If
        ' The timer is created once, on the first positive value; later calls only change its
        ' interval.
        If TimerAutoActu Is Nothing Then TimerAutoActu = New System.Windows.Forms.Timer
        ' Seconds to milliseconds, e.g. 30 becomes 30000. Values above 2147483 overflow Integer
        ' and throw.
        TimerAutoActu.Interval = pSeconds * 1000
        ' pSeconds is positive here, so Interval is at least 1000 and the timer is always enabled.
        TimerAutoActu.Enabled = CBool(TimerAutoActu.Interval <> 0)
    End Sub

    ''' <summary>
    ''' Vérifie si un document est déjà ouvert
    ''' </summary>
    ''' <param name="pSeries">La souche du document</param>
    ''' <param name="pDocNum">Le numéro du document</param>
    ''' <param name="pSecondsMax">Délai maxi (en secondes) sans actualiser l'état de l'enregistrement pour être considéré comme non ouvert. Laisser à -1 pour ne pas utiliser de délai</param>
    ''' <param name="pAppName">Pour rechercher uniquement dans cette appli</param>
    ''' <param name="pNotAppName">Pour rechercher ailleurs que dans cette appli</param>
    ''' <returns>Une chaine de texte "" si disponible, ou un message d'erreur contenant un message</returns>
    Public Shared Function GetOpenState(ByVal pSeries As Long, ByVal pDocNum As String, Optional ByVal pSecondsMax As Long = -1, Optional ByVal pGetSecondsMaxFromTimer As Boolean = True, Optional ByVal pAppName As String = "", Optional ByVal pNotAppName As String = "")
        'contrôle s'il y a déjà un dossier ouvert ailleurs
        Dim lSQL As String
        ' Val reads leading digits, so "123abc" gives 123 and "" gives 0. Series and number are
        ' unquoted, so SQL Server compares the text columns with numbers. The function has no As
        ' clause and returns Object; callers treat the result as a String.
        lSQL = "SELECT * FROM [@IXVINOR_DocOuverts] WHERE U_Series=" & pSeries.ToString() & " AND U_DocNum=" & Val(pDocNum).ToString
        ' pAppName keeps only one application and pNotAppName excludes one; the two filters can be
        ' combined.
        If pAppName <> "" Then
            lSQL += " AND U_AppName='" & StrClean(pAppName) & "'"
        End If
        If pNotAppName <> "" Then
            lSQL += " AND U_AppName<>'" & StrClean(pNotAppName) & "'"
        End If
        ' An explicit pSecondsMax of 0 or more takes priority. Otherwise, if allowed and the timer
        ' exists, the timer interval in seconds is used, so 30000 ms gives "< 30". With neither,
        ' stale rows still count as open.
        If pSecondsMax > -1 Then
            lSQL += " AND DATEDIFF(s,U_LastSeen,GetDate())<" & pSecondsMax.ToString
        ElseIf pGetSecondsMaxFromTimer AndAlso Not TimerAutoActu Is Nothing Then
            lSQL += " AND DATEDIFF(s,U_LastSeen,GetDate())<" & (TimerAutoActu.Interval / 1000).ToString
        End If

        If UseADOcnx Then
            Dim lRSet As New ADODB.Recordset
            lRSet.Open(lSQL, ADOcnx)

            Try
                ' Only the first matching row is used for the message, even if several rows match.
                If lRSet.EOF Then
                    Return ""
                Else
                    Return "Ce document est déjà ouvert par '" + lRSet.Fields("U_LoginWin").Value + "' dans " + lRSet.Fields("U_AppName").Value + " avec le login '" + lRSet.Fields("U_LoginSBO").Value + "' sur le poste '" + lRSet.Fields("U_HostName").Value + "'"
                End If
            Finally
                ' Finally closes the recordset even after Return.
                lRSet.Close()
            End Try
        Else
            '----------- DI --------------
            Dim lRSet As SAPbobsCOM.Recordset
            ' DI path, with the same logic and message as the ADO branch.
            lRSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            lRSet.DoQuery(lSQL)
            Try
                If lRSet.EoF Then
                    Return ""
                Else
                    Return "Ce document est déjà ouvert par '" + lRSet.Fields.Item("U_LoginWin").Value + "' dans " + lRSet.Fields.Item("U_AppName").Value + " avec le login '" + lRSet.Fields.Item("U_LoginSBO").Value + "' sur le poste '" + lRSet.Fields.Item("U_HostName").Value + "'"
                End If
            Finally
                ' Released in Finally so both Return paths free the COM object.
                Runtime.InteropServices.Marshal.ReleaseComObject(lRSet)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Handles data loads on form type 149: the before-action step drops the row of the document
    ''' being left, and the after-action step checks the new document and records it.
    ''' </summary>
    Private Shared Sub SBOapp_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles SBOapp.FormDataEvent
        Try
            Try
                If BusinessObjectInfo.FormTypeEx = "149" AndAlso BusinessObjectInfo.EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD Then
                    Dim Form As SAPbouiCOM.Form = SBOapp.Forms.Item(BusinessObjectInfo.FormUID)
                    Dim Series As Integer = CInt(xVal(CType(Form.Items.Item("88").Specific, SAPbouiCOM.ComboBox).Value))
                    Dim DocNum As Long = CLng(xVal(CType(Form.Items.Item("8").Specific, SAPbouiCOM.EditText).Value))
                    ' In the before-action step, the values read are those shown before the load.
                    ' The row is deleted only if item "1" is enabled, because a blocked form never
                    ' wrote a row. Since WriteClose does not filter by process, deleting then
                    ' could remove another SAP user's row for the same document.
                    If BusinessObjectInfo.BeforeAction Then
                        If Form.Items.Item("1").Enabled Then
                            WriteClose(Series, DocNum, "SAP")
                        End If
                    Else
                        'CheckOpen
                        Dim lOpenState As String = ""
                        Dim lBlocked As Boolean = False
                        ' Re-enabled first, so that a form blocked on its previous document starts
                        ' unblocked.
                        Form.Items.Item("1").Enabled = True

                        If ActionOuvertureSAP_DevisDejaOuvertDansSAP <> en_TypeAction.Ignore Then
                            ' Looks for rows of any SAP client, this one included. Other windows
                            ' of this process showing the same document also count, while this
                            ' load's own row is not written yet.
                            lOpenState = GetOpenState(Series, DocNum, -1, True, "SAP")
                            If lOpenState <> "" Then
                                SBOapp.MessageBox(lOpenState)
                                If ActionOuvertureSAP_DevisDejaOuvertDansSAP = en_TypeAction.Bloque Then
                                    lBlocked = True
                                End If
                            End If
                        End If

                        If ActionOuvertureSAP_DevisDejaOuvertDansAutre <> en_TypeAction.Ignore Then
                            ' Looks for rows written by any application except "SAP". The two
                            ' checks are independent, so the user may see two message boxes.
                            lOpenState = GetOpenState(Series, DocNum, -1, True, "", "SAP")
                            If lOpenState <> "" Then
                                SBOapp.MessageBox(lOpenState)
                                If ActionOuvertureSAP_DevisDejaOuvertDansAutre = en_TypeAction.Bloque Then
                                    lBlocked = True
                                End If
                            End If
                        End If

                        ' A blocked form writes no row, so it is not shown to others as holding
                        ' the document.
                        If lBlocked Then
                            Form.Items.Item("1").Enabled = False
                        Else
                            Form.Items.Item("1").Enabled = True
                            WriteOpen("SAP", Series, DocNum)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' The inner Catch reports to the status bar. If that report fails, the outer Catch
                ' shows a message box instead.
                SBOTools.SetStatusBarMessage(AppName & " : SBOapp_FormDataEvent : " & ex.Message & ex.StackTrace, CType(5, SAPbouiCOM.BoMessageTime), True)
            End Try
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical, "Exception DocMonitor")
        End Try
    End Sub

    Private Shared Sub SBOapp_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles SBOapp.ItemEvent
        Try
            Try
                'Si un des documents est fermé, le marque fermé dans la table UDT
                If pVal.FormTypeEx = "149" Then
                    ' Runs before a close or unload of form type 149, while the form's items can
                    ' still be read.
                    If (pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE OrElse pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD) And pVal.BeforeAction Then
                        Dim Form As SAPbouiCOM.Form = SBOapp.Forms.Item(pVal.FormUID)
                        ' Skips forms with no number, because converting an empty text to Long
                        ' would throw.
                        If CType(Form.Items.Item("8").Specific, SAPbouiCOM.EditText).Value IsNot Nothing AndAlso CType(Form.Items.Item("8").Specific, SAPbouiCOM.EditText).Value <> "" Then
                            ' Deletes every "SAP" row for this series and number, not only the
                            ' rows written by this process.
                            WriteClose(CType(CType(Form.Items.Item("88").Specific, SAPbouiCOM.ComboBox).Value, Long), CType(CType(Form.Items.Item("8").Specific, SAPbouiCOM.EditText).Value, Long), "SAP")
                        End If
                    End If
                End If
            Catch ex As Exception
                SBOTools.SetStatusBarMessage(AppName & " : SBOapp_ItemEvent : " & ex.Message & ex.StackTrace, CType(5, SAPbouiCOM.BoMessageTime), True)
            End Try
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical, "Exception DocMonitor")
        End Try
    End Sub

    ''' <summary>
    ''' Before menus "1281" and "1282" run on an active form of type 149, the row for the displayed
    ''' document is deleted.
    ''' </summary>
    Private Shared Sub SBOapp_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean) Handles SBOapp.MenuEvent
        Try
            Try
                If pVal.BeforeAction Then
                    'Si le document est fermé via la fermeture de la fenetre, le marque fermé dans la table UDT
                    If pVal.MenuUID = "1282" OrElse pVal.MenuUID = "1281" Then
                        'Si un des documents est fermé, le marque fermé dans la table UDT
                        Dim Forms As SAPbouiCOM.Forms = SBOapp.Forms
                        If Forms.ActiveForm IsNot Nothing AndAlso Forms.ActiveForm.TypeEx = "149" Then
                            Dim form As SAPbouiCOM.Form = Forms.ActiveForm
                            ' Unlike ItemEvent, the number is not checked for emptiness here. An
                            ' empty value throws and ends up in the status bar Catch.
                            WriteClose(CType(CType(form.Items.Item("88").Specific, SAPbouiCOM.ComboBox).Value, Long), CType(CType(form.Items.Item("8").Specific, SAPbouiCOM.EditText).Value, Long), "SAP")
                        End If
                    End If
                End If
            Catch ex As Exception
                SBOTools.SetStatusBarMessage(AppName & " : SBOapp_MenuEvent : " & ex.Message & ex.StackTrace, CType(5, SAPbouiCOM.BoMessageTime), True)
            End Try
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical, "Exception DocMonitor")
        End Try
    End Sub

    ''' <summary>
    ''' Initialise la classe pour capter l'ouverture/fermeture des documents ouverts par le le DI utilisé
    ''' </summary>
    Public Shared Sub Init(Optional ByVal pSBOApp As SAPbouiCOM.Application = Nothing, Optional ByVal pActionOuvertureSAP_DevisDejaOuvertDansSAP As en_TypeAction = en_TypeAction.Ignore, Optional ByVal pActionOuvertureSAP_DevisDejaOuvertDansAutre As en_TypeAction = en_TypeAction.Bloque, Optional ByVal pTimerAutoActu As Integer = -1, Optional pNotCheckInstall As Boolean = False, Optional ByVal pADOcnx As ADODB.Connection = Nothing)
        SBOTools.AddLog("clsDocMonitor.Init - Start", 4)

        ' Assigning the WithEvents field attaches the three Handles methods above. An omitted
        ' pSBOApp falls back to SBOTools.SBOapp.
        SBOapp = pSBOApp
        If SBOapp Is Nothing Then
            SBOapp = SBOTools.SBOapp
        End If
        ' An existing SBOcomp is kept. Otherwise it comes from the UI application's DI company, or
        ' from SBOTools when there is no UI application.
        If SBOcomp Is Nothing Then
            If SBOapp IsNot Nothing Then SBOcomp = SBOapp.Company.GetDICompany Else SBOcomp = SBOTools.SBOcomp
        End If

        ' Passing a connection switches every query to ADO. UseADOcnx is never set back to False
        ' here.
        If pADOcnx IsNot Nothing Then
            ADOcnx = pADOcnx
            UseADOcnx = True
        End If

        ' Only the "manager" user runs CheckInstall; other users need the table to exist already.
        ' SBOcomp must be set by this point.
        If Not pNotCheckInstall AndAlso SBOcomp.UserName = "manager" Then
            CheckInstall()
        End If

        ' The defaults are Ignore for a document already open in SAP and Bloque for one open in
        ' another application.
        ActionOuvertureSAP_DevisDejaOuvertDansSAP = pActionOuvertureSAP_DevisDejaOuvertDansSAP
        ActionOuvertureSAP_DevisDejaOuvertDansAutre = pActionOuvertureSAP_DevisDejaOuvertDansAutre
        ' The default of -1 leaves the timer off, or stops it if it is already running.
        SetTimerAutoActu(pTimerAutoActu)

        ' Purges rows left by dead processes of this host and user; it needs the table to exist.
        ClearInexistantProcess()

        SBOTools.AddLog("clsDocMonitor.Init - Done", 4)
    End Sub

End Class
