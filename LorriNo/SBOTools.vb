Imports System.Xml

''' <summary>
''' Outils communs des add-ons SBO : connexion UI/DI, journal, barre d'état, transactions DI,
''' lecture/écriture des valeurs des formulaires, métadonnées, requêtes et contrats de service.
''' </summary>
''' <remarks>Tous les membres sont partagés : le programme les appelle par le type, par une instance ou par Imports.</remarks>
Public Class SBOTools

#Region "Etat et connexion"

    ''' <summary>Application UI API de la session</summary>
    Public Shared SBOapp As SAPbouiCOM.Application
    ''' <summary>Société DI API de la session</summary>
    Public Shared SBOcomp As SAPbobsCOM.Company
    ''' <summary>Formulaires ouverts de la session</summary>
    Public Shared SBOforms As SAPbouiCOM.Forms

    ''' <summary>Détail de la dernière erreur d'un appel SBOTools</summary>
    Public Shared LastErrorString As String = ""
    Public Shared LastErrorSource As String = ""
    Public Shared LastErrorNum As Integer = 0

    ''' <summary>Groupe d'articles des contrats de service déliés (paramètre U_GrpDelnk)</summary>
    Public Shared oItemGroupsDeLink As Integer = 0

    ''' <summary>Contrats de service déliés par UnLinkServiceContract, clé CStr(ContractID)</summary>
    Public Shared colBackupLinkServiceContract As New Collection
    ''' <summary>Fiches équipement déliées par UnLinkCustomerEquipmentCard, clé CStr(InsID)</summary>
    Public Shared colBackupLinkCustomerEquipmentCard As New Collection

    Private Shared ReadOnly AppName As String = System.Windows.Forms.Application.ProductName

    Private Shared Sub SetError(ByVal pSource As String, ByVal pNum As Integer, ByVal pMsg As String)
        LastErrorSource = pSource
        LastErrorNum = pNum
        LastErrorString = pMsg
        AddLog(pSource & " : " & pMsg, 1)
    End Sub

    Private Shared Sub SetDIError(ByVal pSource As String)
        Dim lNum As Integer = 0
        Dim lMsg As String = ""
        SBOcomp.GetLastError(lNum, lMsg)
        SetError(pSource, lNum, lMsg)
    End Sub

    ''' <summary>
    ''' Connexion à l'UI API avec la chaîne de connexion reçue de SBO, puis à la société DI de la même session
    ''' </summary>
    ''' <param name="pConnectionString">La chaîne de connexion passée par SBO à l'add-on (telle quelle)</param>
    ''' <param name="pFlag">Sans effet ; gardé pour les appelants</param>
    ''' <returns>False en cas d'échec, le détail est dans LastErrorString</returns>
    Public Shared Function Connect(ByVal pConnectionString As String, ByVal pFlag As Boolean) As Boolean
        Try
            Dim lGui As New SAPbouiCOM.SboGuiApi
            lGui.Connect(pConnectionString)
            SBOapp = lGui.GetApplication(-1)
            SBOforms = SBOapp.Forms
            SBOcomp = SBOapp.Company.GetDICompany()
            Return True
        Catch ex As Exception
            SBOapp = Nothing
            SBOforms = Nothing
            SBOcomp = Nothing
            SetError("SBOTools.Connect", -1, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Connexion OLE DB (ADO.NET) à la base de la société, non ouverte
    ''' </summary>
    ''' <returns>Nothing si OLE DB n'est pas disponible (LastErrorString)</returns>
    Public Shared Function GetADONETcnx() As System.Data.OleDb.OleDbConnection
        ' Mono has no OLE DB provider: the constructor throws and the finalizer of the half-built
        ' object then ends the process, so no connection object is made there.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            SetError("SBOTools.GetADONETcnx", -1, "OLE DB n'est pas disponible sur cette plate-forme.")
            Return Nothing
        End If
        Return New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;Data Source=" & SBOcomp.Server & ";Initial Catalog=" & SBOcomp.CompanyDB & ";Integrated Security=SSPI")
    End Function

#End Region

#Region "Journal"

    ''' <summary>Niveaux de journal écrits sous le nom SBOTools.LogLevel</summary>
    Public Enum LogLevels
        Information = 3
        Success = 3
        moyen = 4
    End Enum

    Public Enum enumAlertLevel
        [Error] = 1
        Information = 3
        Trace = 4
        Debug = 5
        SQL = 6
    End Enum

    Public Enum eMsgType
        Information = 3
        SuccessInfo = 3
        RecordInfo = 4
    End Enum

    Public Enum enuLogLevel
        INFO = 3
        TRACE = 4
        DEBUG = 5
        FORM_EVENT = 6
    End Enum

    Public Enum IconeEnum
        Avertissement = 2
    End Enum

    ''' <summary>Ecrire le journal dans la table @IXVINOR_LOG en plus du fichier</summary>
    Public Shared LogInDB As Boolean = False
    ''' <summary>Niveau maximum écrit : 1 erreurs, 3 étapes principales, 4 à 6 détail</summary>
    Public Shared LogLevel As LogLevels = LogLevels.Information

    Private Shared LogCounter As Integer = 0

    ''' <summary>Fichier du journal</summary>
    Private Shared ReadOnly Property LogFile() As String
        Get
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), AppName, AppName & ".log")
        End Get
    End Property

    ''' <summary>
    ''' Ajoute une ligne au journal si pLevel est au plus LogLevel
    ''' </summary>
    ''' <param name="pMsg">le message</param>
    ''' <param name="pLevel">1 erreur, 3 étape principale, 4 à 6 détail</param>
    Public Shared Sub AddLog(ByVal pMsg As String, ByVal pLevel As Integer)
        If pLevel > LogLevel Then Exit Sub
        ' The log never stops its caller: a failure to write is dropped.
        Try
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(LogFile))
            IO.File.AppendAllText(LogFile, Format(Now, "yyyy-MM-dd HH:mm:ss") & vbTab & pLevel.ToString & vbTab & pMsg & vbCrLf)
        Catch ex As Exception
        End Try
        If LogInDB AndAlso SBOcomp IsNot Nothing Then
            Try
                LogCounter += 1
                Dim lRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Dim lCode As String = Now.Ticks.ToString & LogCounter.ToString("000")
                lRS.DoQuery("INSERT INTO [@IXVINOR_LOG] (Code, Name, U_LogDate, U_Niveau, U_Message, U_Poste, U_LoginSBO) VALUES ('" & lCode & "', '" & lCode & "', '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "', '" & pLevel.ToString & "', '" & ObsaTix.Objets.StrClean(pMsg) & "', '" & ObsaTix.Objets.StrClean(Environment.MachineName) & "', '" & ObsaTix.Objets.StrClean(SBOcomp.UserName) & "')")
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Crée la table du journal @IXVINOR_LOG et ses champs si besoin
    ''' </summary>
    Public Shared Function InitLogTable() As Boolean
        Try
            If Not UDTExists("IXVINOR_LOG") AndAlso Not AddUDT("IXVINOR_LOG", "Journal") Then Return False
            If Not UDFExists("IXVINOR_LOG", "LogDate") AndAlso Not AddUDF("@IXVINOR_LOG", "LogDate", "Date", SAPbobsCOM.BoFieldTypes.db_Alpha, 20) Then Return False
            If Not UDFExists("IXVINOR_LOG", "Niveau") AndAlso Not AddUDF("@IXVINOR_LOG", "Niveau", "Niveau", SAPbobsCOM.BoFieldTypes.db_Alpha, 2) Then Return False
            If Not UDFExists("IXVINOR_LOG", "Message") AndAlso Not AddUDF("@IXVINOR_LOG", "Message", "Message", SAPbobsCOM.BoFieldTypes.db_Memo, 0) Then Return False
            If Not UDFExists("IXVINOR_LOG", "Poste") AndAlso Not AddUDF("@IXVINOR_LOG", "Poste", "Poste", SAPbobsCOM.BoFieldTypes.db_Alpha, 50) Then Return False
            If Not UDFExists("IXVINOR_LOG", "LoginSBO") AndAlso Not AddUDF("@IXVINOR_LOG", "LoginSBO", "Login SAP", SAPbobsCOM.BoFieldTypes.db_Alpha, 50) Then Return False
            Return True
        Catch ex As Exception
            SetError("SBOTools.InitLogTable", -1, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>Crée une table utilisateur sans objet</summary>
    Private Shared Function AddUDT(ByVal pTable As String, ByVal pDescription As String) As Boolean
        Dim lUDT As SAPbobsCOM.UserTablesMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        lUDT.TableName = pTable
        lUDT.TableDescription = pDescription
        lUDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
        If lUDT.Add() <> 0 Then SetDIError("SBOTools.AddUDT(" & pTable & ")") : Return False
        Return True
    End Function

    ''' <summary>Crée un champ utilisateur (pTable avec @ pour une table utilisateur)</summary>
    Private Shared Function AddUDF(ByVal pTable As String, ByVal pField As String, ByVal pDescription As String, ByVal pType As SAPbobsCOM.BoFieldTypes, ByVal pSize As Integer) As Boolean
        Dim lUDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        lUDF.TableName = pTable
        lUDF.Name = pField
        lUDF.Description = pDescription
        lUDF.Type = pType
        If pSize > 0 Then lUDF.EditSize = pSize
        If lUDF.Add() <> 0 Then SetDIError("SBOTools.AddUDF(" & pTable & "." & pField & ")") : Return False
        Return True
    End Function

    ''' <summary>
    ''' Journalise l'environnement : poste, utilisateurs, versions, société
    ''' </summary>
    Public Shared Sub LogSystemInfos(ByVal pLevel As Integer)
        AddLog("Poste : " & Environment.MachineName & ", utilisateur Windows : " & Environment.UserName, pLevel)
        AddLog("Système : " & Environment.OSVersion.ToString & ", CLR " & Environment.Version.ToString, pLevel)
        AddLog("Application : " & AppName & " " & System.Windows.Forms.Application.ProductVersion, pLevel)
        If SBOcomp IsNot Nothing Then AddLog("Utilisateur SAP : " & SBOcomp.UserName & ", société : " & CStr(GetSelect("SELECT CompnyName FROM OADM")), pLevel)
    End Sub

    ''' <summary>Enregistre LogInDB et LogLevel (section Config de l'application pApp, ou de celle-ci)</summary>
    Public Shared Sub SaveSettings(ByVal pApp As String)
        If pApp = "" Then pApp = AppName
        SaveSetting(pApp, "Config", "LogInDB", CStr(LogInDB))
        SaveSetting(pApp, "Config", "LogLevel", CStr(CInt(LogLevel)))
    End Sub

    ''' <summary>Relit LogInDB et LogLevel enregistrés par SaveSettings</summary>
    Public Shared Sub LoadSettings(ByVal pApp As String)
        If pApp = "" Then pApp = AppName
        LogInDB = CBool(GetSetting(pApp, "Config", "LogInDB", CStr(LogInDB)))
        LogLevel = CInt(GetSetting(pApp, "Config", "LogLevel", CStr(CInt(LogLevel))))
    End Sub

#End Region

#Region "Barre d'état et messages"

    ''' <summary>Message dans la barre d'état de SBO (pIsError : en erreur)</summary>
    Public Shared Sub SetStatusBarMessage(ByVal pMsg As String, Optional ByVal pTime As SAPbouiCOM.BoMessageTime = SAPbouiCOM.BoMessageTime.bmt_Short, Optional ByVal pIsError As Boolean = True)
        If pIsError Then AddLog(pMsg, 2)
        If SBOapp IsNot Nothing Then SBOapp.SetStatusBarMessage(pMsg, pTime, pIsError)
    End Sub

    ''' <summary>Texte dans la barre d'état de SBO avec son type (succès, avertissement, erreur)</summary>
    Public Shared Sub StatusBarSetText(ByVal pMsg As String, Optional ByVal pTime As SAPbouiCOM.BoMessageTime = SAPbouiCOM.BoMessageTime.bmt_Short, Optional ByVal pType As SAPbouiCOM.BoStatusBarMessageType = SAPbouiCOM.BoStatusBarMessageType.smt_Success)
        If pType = SAPbouiCOM.BoStatusBarMessageType.smt_Error Then AddLog(pMsg, 2)
        If SBOapp IsNot Nothing Then SBOapp.StatusBar.SetText(pMsg, pTime, pType)
    End Sub

    ''' <summary>Boîte de message SBO avec un titre, pour des listes d'erreurs ou d'alertes</summary>
    Public Shared Sub SetMessageBox(ByVal pText As String, ByVal pTitle As String)
        SBOapp.MessageBox(pTitle & vbCrLf & vbCrLf & pText)
    End Sub

#End Region

#Region "Transactions DI"

    ''' <summary>Une transaction DI est ouverte</summary>
    Public Shared ReadOnly Property InTransaction() As Boolean
        Get
            Return SBOcomp IsNot Nothing AndAlso SBOcomp.InTransaction
        End Get
    End Property

    ''' <summary>Ouvre une transaction DI</summary>
    Public Shared Function StartTransaction() As Boolean
        Try
            SBOcomp.StartTransaction()
            AddLog("SBOTools.StartTransaction", 5)
            Return True
        Catch ex As Exception
            SetError("SBOTools.StartTransaction", -1, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Valide ou annule la transaction DI ouverte
    ''' </summary>
    ''' <param name="pOption">wf_Commit ou wf_RollBack</param>
    ''' <param name="pLog">journaliser la fin de transaction</param>
    ''' <param name="pLevel">niveau de journal</param>
    ''' <param name="pDetail">texte ajouté au journal (un Boolean n'ajoute rien)</param>
    ''' <param name="pMsgRollBack">texte journalisé en cas d'annulation</param>
    ''' <returns>False si aucune transaction n'était ouverte ou si la fin a échoué</returns>
    Public Shared Function EndTransaction(ByVal pOption As SAPbobsCOM.BoWfTransOpt, Optional ByVal pLog As Boolean = True, Optional ByVal pLevel As Integer = 3, Optional ByVal pDetail As Object = False, Optional ByVal pMsgRollBack As String = "") As Boolean
        Dim lText As String = If(pOption = SAPbobsCOM.BoWfTransOpt.wf_Commit, "Transaction validée", "Transaction annulée")
        If pOption <> SAPbobsCOM.BoWfTransOpt.wf_Commit AndAlso pMsgRollBack <> "" Then lText &= " : " & pMsgRollBack
        If TypeOf pDetail Is String Then lText &= " : " & CStr(pDetail)
        If Not InTransaction Then
            If pLog Then AddLog("SBOTools.EndTransaction : aucune transaction ouverte (" & lText & ")", pLevel)
            Return False
        End If
        Try
            SBOcomp.EndTransaction(pOption)
            If pLog Then AddLog("SBOTools.EndTransaction : " & lText, pLevel)
            Return True
        Catch ex As Exception
            SetError("SBOTools.EndTransaction", -1, ex.Message)
            Return False
        End Try
    End Function

#End Region

#Region "Valeurs des formulaires"

    Private Shared Function Frm(ByVal pFormUID As String) As SAPbouiCOM.Form
        Return SBOapp.Forms.Item(pFormUID)
    End Function

    ''' <summary>Valeur d'un EditText</summary>
    Public Shared Function GetValEditText(ByVal pFormUID As String, ByVal pItemUID As String) As String
        Return CType(Frm(pFormUID).Items.Item(pItemUID).Specific, SAPbouiCOM.EditText).Value
    End Function

    ''' <summary>Valeur sélectionnée d'un ComboBox, "" sans sélection</summary>
    Public Shared Function GetValComboBox(ByVal pFormUID As String, ByVal pItemUID As String) As String
        Dim lCombo As SAPbouiCOM.ComboBox = Frm(pFormUID).Items.Item(pItemUID).Specific
        If lCombo.Selected Is Nothing Then Return ""
        Return lCombo.Selected.Value
    End Function

    ''' <summary>Etat d'un CheckBox</summary>
    Public Shared Function GetValCheckBox(ByVal pFormUID As String, ByVal pItemUID As String) As Boolean
        Return CType(Frm(pFormUID).Items.Item(pItemUID).Specific, SAPbouiCOM.CheckBox).Checked
    End Function

    ''' <summary>
    ''' Valeur d'une UserDataSource, ou de l'item pUID si pIsDataSource est False
    ''' </summary>
    Public Shared Function GetValDataSource(ByVal pFormUID As String, ByVal pUID As String, Optional ByVal pIsDataSource As Boolean = True) As String
        If pIsDataSource Then Return Frm(pFormUID).DataSources.UserDataSources.Item(pUID).ValueEx
        Dim lSpecific As Object = Frm(pFormUID).Items.Item(pUID).Specific
        If TypeOf lSpecific Is SAPbouiCOM.ComboBox Then Return GetValComboBox(pFormUID, pUID)
        Return CStr(lSpecific.Value)
    End Function

    ''' <summary>
    ''' Ecrit une UserDataSource, ou l'item pUID si pIsDataSource est False
    ''' </summary>
    Public Shared Sub SetValDataSource(ByVal pFormUID As String, ByVal pUID As String, ByVal pValue As String, Optional ByVal pIsDataSource As Boolean = True)
        If pIsDataSource Then
            Frm(pFormUID).DataSources.UserDataSources.Item(pUID).ValueEx = pValue
            Exit Sub
        End If
        Dim lSpecific As Object = Frm(pFormUID).Items.Item(pUID).Specific
        If TypeOf lSpecific Is SAPbouiCOM.ComboBox Then
            If pValue <> "" Then CType(lSpecific, SAPbouiCOM.ComboBox).Select(pValue, SAPbouiCOM.BoSearchKey.psk_ByValue)
        Else
            lSpecific.Value = pValue
        End If
    End Sub

    ''' <summary>
    ''' Ecrit un EditText ; pForce l'écrit même désactivé (activé le temps de l'écriture)
    ''' </summary>
    Public Shared Sub SetValEditText(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pValue As String, ByVal pForce As Boolean)
        Dim lItem As SAPbouiCOM.Item = Frm(pFormUID).Items.Item(pItemUID)
        Dim lEnabled As Boolean = lItem.Enabled
        If pForce AndAlso Not lEnabled Then lItem.Enabled = True
        CType(lItem.Specific, SAPbouiCOM.EditText).Value = pValue
        If lItem.Enabled <> lEnabled Then lItem.Enabled = lEnabled
    End Sub

    ''' <summary>
    ''' Ecrit la cellule EditText pRow de la colonne pColUID d'une matrice
    ''' </summary>
    ''' <param name="pForce">écrit même si la colonne est désactivée</param>
    ''' <param name="pTry">sans effet ; gardé pour les appelants</param>
    Public Shared Sub SetValEditText(ByVal pFormUID As String, ByVal pMatrixUID As String, ByVal pColUID As String, ByVal pRow As Integer, ByVal pValue As String, Optional ByVal pForce As Boolean = False, Optional ByVal pTry As Integer = 0)
        Dim lMatrix As SAPbouiCOM.Matrix = Frm(pFormUID).Items.Item(pMatrixUID).Specific
        CType(lMatrix.Columns.Item(pColUID).Cells.Item(pRow).Specific, SAPbouiCOM.EditText).Value = pValue
    End Sub

    ''' <summary>Vide les valeurs valides d'un ComboBox</summary>
    Public Shared Sub ClearComboBox(ByVal pCombo As SAPbouiCOM.ComboBox)
        Do While pCombo.ValidValues.Count > 0
            pCombo.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
        Loop
    End Sub

    ''' <summary>Sélectionne dans la grille la ligne cliquée</summary>
    Public Shared Sub SelectGridRow(ByVal pGrid As SAPbouiCOM.Grid, ByVal pEvent As SAPbouiCOM.ItemEvent)
        If pEvent.Row < 0 Then Exit Sub
        pGrid.Rows.SelectedRows.Clear()
        pGrid.Rows.SelectedRows.Add(pEvent.Row)
    End Sub

    ''' <summary>Outils de l'UI API</summary>
    Public Class UI
        ''' <summary>Outils des ComboBox</summary>
        Public Class ComboBox
            ''' <summary>
            ''' Remplace les valeurs valides du ComboBox par celles de la requête (col 0 valeur, col 1 description), par un lot XML
            ''' </summary>
            ''' <param name="pOneColumn">la requête n'a qu'une colonne : elle sert de valeur et de description</param>
            Public Shared Sub LoadValidValuesByXML(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pSQL As String, ByVal pOneColumn As Boolean)
                ClearComboBox(Frm(pFormUID).Items.Item(pItemUID).Specific)
                Dim lXml As New XmlDocument
                lXml.LoadXml("<Application><forms><action type=""update""><form><items><action type=""update""><item><specific><ValidValues><action type=""add""/></ValidValues></specific></item></action></items></form></action></forms></Application>")
                CType(lXml.SelectSingleNode("//form"), XmlElement).SetAttribute("uid", pFormUID)
                CType(lXml.SelectSingleNode("//item"), XmlElement).SetAttribute("uid", pItemUID)
                Dim lAction As XmlElement = lXml.SelectSingleNode("//ValidValues/action")
                Dim lRS As SAPbobsCOM.Recordset = Query(pSQL)
                Do While Not lRS.EoF
                    Dim lValue As XmlElement = lXml.CreateElement("ValidValue")
                    lValue.SetAttribute("value", CStr(lRS.Fields.Item(0).Value))
                    lValue.SetAttribute("description", CStr(lRS.Fields.Item(If(pOneColumn, 0, 1)).Value))
                    lAction.AppendChild(lValue)
                    lRS.MoveNext()
                Loop
                SBOapp.LoadBatchActions(lXml.InnerXml)
            End Sub

            ''' <summary>
            ''' Remplace les valeurs valides du ComboBox par celles de la requête, ligne par ligne
            ''' </summary>
            Public Shared Sub LoadValidValuesByInLine(ByVal pCombo As SAPbouiCOM.ComboBox, ByVal pSQL As String, ByVal pOneColumn As Boolean)
                ClearComboBox(pCombo)
                Dim lRS As SAPbobsCOM.Recordset = Query(pSQL)
                Do While Not lRS.EoF
                    pCombo.ValidValues.Add(CStr(lRS.Fields.Item(0).Value), CStr(lRS.Fields.Item(If(pOneColumn, 0, 1)).Value))
                    lRS.MoveNext()
                Loop
            End Sub
        End Class
    End Class

#End Region

#Region "Conversions"

    ''' <summary>Date d'une chaîne de date de l'UI (yyyyMMdd), Nothing pour une chaîne vide</summary>
    Public Shared Function DStr2Date(ByVal pDate As String) As Date
        If pDate Is Nothing OrElse pDate.Trim = "" Then Return Nothing
        Dim lDate As Date
        If Date.TryParseExact(pDate.Trim, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, lDate) Then Return lDate
        Return CDate(pDate)
    End Function

    ''' <summary>Chaîne de date pour l'UI (yyyyMMdd)</summary>
    Public Shared Function Date2Str(ByVal pDate As Date) As String
        Return Format(pDate, "yyyyMMdd")
    End Function

    ''' <summary>Chaîne numérique pour l'UI (point décimal)</summary>
    Public Shared Function SBOStr(ByVal pValue As Double) As String
        Return pValue.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Nombre d'une chaîne numérique de l'UI ("1 234,50 EUR" donne 1234.5)</summary>
    Public Shared Function SBOVal(ByVal pValue As String) As Double
        If pValue Is Nothing Then Return 0
        Dim lText As String = Text.RegularExpressions.Regex.Replace(pValue, "[^0-9,.\-]", "").Replace(",", ".")
        Return Val(lText)
    End Function

#End Region

#Region "Formulaires"

    ''' <summary>Un formulaire de cet UID est ouvert</summary>
    Public Shared Function FormExists(ByVal pFormUID As String) As Boolean
        For i As Integer = 0 To SBOapp.Forms.Count - 1
            If SBOapp.Forms.Item(i).UniqueID = pFormUID Then Return True
        Next
        Return False
    End Function

    ''' <summary>Un formulaire de ce type est ouvert</summary>
    Public Shared Function FormTypeExists(ByVal pTypeEx As String) As Boolean
        Return GetLastFormByType(pTypeEx) IsNot Nothing
    End Function

    ''' <summary>Le formulaire ouvert de ce type de plus grand TypeCount, Nothing sans formulaire</summary>
    Public Shared Function GetLastFormByType(ByVal pTypeEx As String) As SAPbouiCOM.Form
        Dim lForm As SAPbouiCOM.Form = Nothing
        For i As Integer = 0 To SBOapp.Forms.Count - 1
            Dim f As SAPbouiCOM.Form = SBOapp.Forms.Item(i)
            If f.TypeEx = pTypeEx AndAlso (lForm Is Nothing OrElse f.TypeCount > lForm.TypeCount) Then lForm = f
        Next
        Return lForm
    End Function

    ''' <summary>
    ''' Attend jusqu'à pSeconds secondes qu'un formulaire de ce type soit ouvert (actif si pMustBeActive)
    ''' </summary>
    Public Shared Function WaitForm(ByVal pTypeEx As String, ByVal pMustBeActive As Boolean, ByVal pSeconds As Integer) As Boolean
        Dim lEnd As Date = Now.AddSeconds(pSeconds)
        Do
            If pMustBeActive Then
                Try
                    If SBOapp.Forms.ActiveForm.TypeEx = pTypeEx Then Return True
                Catch ex As Exception
                    ' no active form yet
                End Try
            ElseIf FormTypeExists(pTypeEx) Then
                Return True
            End If
            If Now >= lEnd Then Return False
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(100)
        Loop
    End Function

    ''' <summary>Le formulaire a une DBDataSource sur cette table ("@TABLE")</summary>
    Public Shared Function DBSourceExists(ByVal pFormUID As String, ByVal pTable As String) As Boolean
        Dim lForm As SAPbouiCOM.Form = Frm(pFormUID)
        ' The host raises an error for a data source the form does not have.
        Try
            Return lForm.DataSources.DBDataSources.Item(pTable) IsNot Nothing
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Enregistre la mise en page du formulaire pour l'utilisateur (taille, position), par type de formulaire
    ''' </summary>
    Public Shared Sub FormSaveSettings(ByVal pApp As String, ByVal pFormUID As String, ByVal pSize As Boolean, ByVal pPosition As Boolean)
        Dim lForm As SAPbouiCOM.Form = Frm(pFormUID)
        Dim lSection As String = "Form_" & lForm.TypeEx
        If pSize Then
            SaveSetting(pApp, lSection, "width", lForm.Width.ToString)
            SaveSetting(pApp, lSection, "height", lForm.Height.ToString)
        End If
        If pPosition Then
            SaveSetting(pApp, lSection, "left", lForm.Left.ToString)
            SaveSetting(pApp, lSection, "top", lForm.Top.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Reporte la mise en page enregistrée par FormSaveSettings dans le XML des formulaires à charger
    ''' </summary>
    Public Shared Sub FormXMLLoadSettings(ByVal pApp As String, ByVal pXml As XmlDocument, ByVal pSize As Boolean, ByVal pPosition As Boolean)
        For Each lForm As XmlElement In pXml.SelectNodes("//form")
            Dim lSection As String = "Form_" & lForm.GetAttribute("FormType")
            For Each lAttribute As String In New String() {"width", "height", "left", "top"}
                If (lAttribute = "width" OrElse lAttribute = "height") AndAlso Not pSize Then Continue For
                If (lAttribute = "left" OrElse lAttribute = "top") AndAlso Not pPosition Then Continue For
                Dim lValue As String = GetSetting(pApp, lSection, lAttribute, "")
                If lValue <> "" Then lForm.SetAttribute(lAttribute, lValue)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Charge le formulaire du XML avec la mise en page enregistrée et le retourne
    ''' </summary>
    Public Shared Function LoadFormWithSettings(ByVal pApp As String, ByVal pXml As XmlDocument) As SAPbouiCOM.Form
        FormXMLLoadSettings(pApp, pXml, True, False)
        SBOapp.LoadBatchActions(pXml.InnerXml)
        Return Frm(CType(pXml.SelectSingleNode("//form"), XmlElement).GetAttribute("uid"))
    End Function

#End Region

#Region "Métadonnées"

    ''' <summary>Condition SQL sur une table de métadonnées : pTable avec ou sans @</summary>
    Private Shared Function TableIs(ByVal pColumn As String, ByVal pTable As String) As String
        Dim lTable As String = ObsaTix.Objets.StrClean(pTable.TrimStart("@"c))
        Return "(" & pColumn & "='" & lTable & "' OR " & pColumn & "='@" & lTable & "')"
    End Function

    ''' <summary>La table utilisateur existe (nom sans @)</summary>
    Public Shared Function UDTExists(ByVal pTable As String) As Boolean
        Return CInt(GetSelect("SELECT COUNT(*) FROM OUTB WHERE TableName='" & ObsaTix.Objets.StrClean(pTable.TrimStart("@"c)) & "'")) > 0
    End Function

    ''' <summary>Le champ utilisateur existe (pField sans U_ ; pTable avec ou sans @)</summary>
    Public Shared Function UDFExists(ByVal pTable As String, ByVal pField As String) As Boolean
        Return GetFieldID(pTable, pField) >= 0
    End Function

    ''' <summary>Numéro du champ utilisateur pour UserFieldsMD.GetByKey, -1 s'il n'existe pas</summary>
    Public Shared Function GetFieldID(ByVal pTable As String, ByVal pField As String) As Integer
        If pField.StartsWith("U_") Then pField = pField.Substring(2)
        Dim lID As Object = GetSelect("SELECT FieldID FROM CUFD WHERE " & TableIs("TableID", pTable) & " AND AliasID='" & ObsaTix.Objets.StrClean(pField) & "'")
        If lID Is Nothing OrElse CStr(lID) = "" Then Return -1
        Return CInt(lID)
    End Function

    ''' <summary>La valeur valide existe pour le champ utilisateur</summary>
    Public Shared Function ValidValueExists(ByVal pTable As String, ByVal pField As String, ByVal pValue As String) As Boolean
        Dim lID As Integer = GetFieldID(pTable, pField)
        If lID < 0 Then Return False
        Return CInt(GetSelect("SELECT COUNT(*) FROM UFD1 WHERE " & TableIs("TableID", pTable) & " AND FieldID=" & lID.ToString & " AND FldValue='" & ObsaTix.Objets.StrClean(pValue) & "'")) > 0
    End Function

    ''' <summary>La clé (index) utilisateur existe sur la table</summary>
    Public Shared Function IndexExists(ByVal pTable As String, ByVal pIndex As String) As Boolean
        Return CInt(GetSelect("SELECT COUNT(*) FROM OUKD WHERE " & TableIs("TableName", pTable) & " AND KeyName='" & ObsaTix.Objets.StrClean(pIndex) & "'")) > 0
    End Function

    ''' <summary>
    ''' Crée une clé utilisateur (index) sur les champs pColumns (séparés par des virgules, sans U_)
    ''' </summary>
    ''' <returns>0 si réussi, sinon le code d'erreur DI</returns>
    Public Shared Function CreateIndex(ByVal pTable As String, ByVal pIndex As String, ByVal pColumns As String, ByVal pUnique As Boolean) As Integer
        Dim lKey As SAPbobsCOM.UserKeysMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserKeys)
        lKey.TableName = pTable.TrimStart("@"c)
        lKey.KeyName = pIndex
        lKey.Unique = If(pUnique, SAPbobsCOM.BoYesNoEnum.tYES, SAPbobsCOM.BoYesNoEnum.tNO)
        Dim lColumns() As String = pColumns.Split(","c)
        For i As Integer = 0 To lColumns.Length - 1
            If i > 0 Then lKey.Elements.Add()
            lKey.Elements.ColumnAlias = lColumns(i).Trim
        Next
        Dim lRet As Integer = lKey.Add()
        If lRet <> 0 Then SetDIError("SBOTools.CreateIndex(" & pTable & "." & pIndex & ")")
        Return lRet
    End Function

#End Region

#Region "Requêtes enregistrées et recherches formatées"

    ''' <summary>Numéro de la catégorie de requêtes, créée si besoin</summary>
    Private Shared Function QueryCategory(ByVal pCategory As String) As Integer
        Dim lWhere As String = " FROM OQCN WHERE CatName='" & ObsaTix.Objets.StrClean(pCategory) & "'"
        If CInt(GetSelect("SELECT COUNT(*)" & lWhere)) = 0 Then
            SQLExec("INSERT INTO OQCN (CategoryId, CatName) SELECT COALESCE(MAX(CategoryId),0)+1, '" & ObsaTix.Objets.StrClean(pCategory) & "' FROM OQCN")
        End If
        Return CInt(GetSelect("SELECT CategoryId" & lWhere))
    End Function

    ''' <summary>
    ''' Enregistre la requête dans sa catégorie (créée, ou réécrite si pForce ou si son texte a changé)
    ''' et la lie en recherche formatée à l'item (et la colonne) du formulaire
    ''' </summary>
    ''' <param name="pFormID">type du formulaire ; Nothing pour seulement enregistrer la requête</param>
    ''' <param name="pColID">colonne, "-1" pour un item hors matrice</param>
    ''' <param name="pFieldID">sans effet ; gardé pour les appelants</param>
    ''' <returns>0 si réussi, -1 sinon (LastErrorString)</returns>
    Public Shared Function CheckFormatedSearch(ByVal pCategory As String, ByVal pQueryName As String, ByVal pSQL As String, ByVal pFormID As String, ByVal pItemID As String, ByVal pColID As String, ByVal pFieldID As Object, ByVal pForce As Boolean) As Integer
        Try
            Dim lCategory As Integer = QueryCategory(pCategory)
            Dim lWhere As String = " FROM OUQR WHERE QCategory=" & lCategory.ToString & " AND QName='" & ObsaTix.Objets.StrClean(pQueryName) & "'"
            If CInt(GetSelect("SELECT COUNT(*)" & lWhere)) = 0 Then
                SQLExec("INSERT INTO OUQR (IntrnalKey, QCategory, QName, QString) SELECT COALESCE(MAX(IntrnalKey),0)+1, " & lCategory.ToString & ", '" & ObsaTix.Objets.StrClean(pQueryName) & "', '" & ObsaTix.Objets.StrClean(pSQL) & "' FROM OUQR")
            ElseIf pForce OrElse CStr(GetSelect("SELECT QString" & lWhere)) <> pSQL Then
                SQLExec("UPDATE OUQR SET QString='" & ObsaTix.Objets.StrClean(pSQL) & "' WHERE QCategory=" & lCategory.ToString & " AND QName='" & ObsaTix.Objets.StrClean(pQueryName) & "'")
            End If
            If pFormID Is Nothing OrElse pFormID = "" OrElse pItemID Is Nothing OrElse pItemID = "" Then Return 0

            Dim lQueryID As Integer = CInt(GetSelect("SELECT IntrnalKey" & lWhere))
            Dim lSearch As String = " FROM CSHS WHERE FormID='" & ObsaTix.Objets.StrClean(pFormID) & "' AND ItemID='" & ObsaTix.Objets.StrClean(pItemID) & "' AND ColID='" & ObsaTix.Objets.StrClean(pColID) & "'"
            If CInt(GetSelect("SELECT COUNT(*)" & lSearch)) = 0 Then
                SQLExec("INSERT INTO CSHS (IndexID, FormID, ItemID, ColID, ActionT, QueryId) SELECT COALESCE(MAX(IndexID),0)+1, '" & ObsaTix.Objets.StrClean(pFormID) & "', '" & ObsaTix.Objets.StrClean(pItemID) & "', '" & ObsaTix.Objets.StrClean(pColID) & "', 2, " & lQueryID.ToString & " FROM CSHS")
            Else
                SQLExec("UPDATE CSHS SET ActionT=2, QueryId=" & lQueryID.ToString & lSearch.Replace(" FROM CSHS", ""))
            End If
            Return 0
        Catch ex As Exception
            SetError("SBOTools.CheckFormatedSearch(" & pQueryName & ")", -1, ex.Message)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Ouvre le résultat d'une requête enregistrée dans une fenêtre SBO
    ''' </summary>
    Public Shared Sub ExecuteUserQuery(ByVal pCategory As String, ByVal pQueryName As String)
        Dim lSQL As String = CStr(GetSelect("SELECT QString FROM OUQR INNER JOIN OQCN ON OQCN.CategoryId=OUQR.QCategory WHERE OQCN.CatName='" & ObsaTix.Objets.StrClean(pCategory) & "' AND OUQR.QName='" & ObsaTix.Objets.StrClean(pQueryName) & "'"))
        If lSQL = "" Then
            SetStatusBarMessage("Requête '" & pQueryName & "' introuvable dans la catégorie '" & pCategory & "'", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Exit Sub
        End If
        Dim lXml As New XmlDocument
        lXml.LoadXml("<Application><forms><action type=""add""><form FormType=""LorriNo_UserQuery"" width=""600"" height=""400""><datasources><DataTables><DataTable Uid=""DT""><Query/></DataTable></DataTables></datasources><items><action type=""add""><item uid=""gResult"" type=""128""><specific DataTable=""DT""/></item><item uid=""2"" type=""4""><specific caption=""Fermer""/></item></action></items></form></action></forms></Application>")
        Dim lForm As XmlElement = lXml.SelectSingleNode("//form")
        lForm.SetAttribute("uid", "UQ" & Now.Ticks.ToString)
        lForm.SetAttribute("title", pQueryName)
        lXml.SelectSingleNode("//Query").InnerText = lSQL
        SBOapp.LoadBatchActions(lXml.InnerXml)
    End Sub

#End Region

#Region "SQL par le DI"

    ''' <summary>Recordset DI de la requête</summary>
    Private Shared Function Query(ByVal pSQL As String) As SAPbobsCOM.Recordset
        Dim lRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        lRS.DoQuery(pSQL)
        Return lRS
    End Function

    ''' <summary>Première colonne de la première ligne, "" sans ligne</summary>
    Public Shared Function GetSelect(ByVal pSQL As String) As Object
        Dim lRS As SAPbobsCOM.Recordset = Query(pSQL)
        If lRS.EoF Then Return ""
        Return lRS.Fields.Item(0).Value
    End Function

    ''' <summary>Exécute une requête sans résultat</summary>
    Public Shared Sub SQLExec(ByVal pSQL As String)
        Query(pSQL)
    End Sub

    ''' <summary>Valeur de pField dans pTable où pWhereField = pWhereSQLValue (déjà écrite en SQL)</summary>
    Public Shared Function GetSelectFromWhere(ByVal pField As String, ByVal pTable As String, ByVal pWhereField As String, ByVal pWhereSQLValue As String) As String
        Return CStr(GetSelect("SELECT " & pField & " FROM " & pTable & " WHERE " & pWhereField & "=" & pWhereSQLValue))
    End Function

    ''' <summary>Nom du partenaire</summary>
    Public Shared Function GetCardName(ByVal pCardCode As String) As String
        Return CStr(GetSelect("SELECT CardName FROM OCRD WHERE CardCode='" & ObsaTix.Objets.StrClean(pCardCode) & "'"))
    End Function

    ''' <summary>Lieu d'installation des fiches équipement du contrat</summary>
    Public Shared Function GetInstallLocationContrat(ByVal pContractID As String) As String
        Return CStr(GetSelect("SELECT TOP 1 OINS.instLction FROM CTR1 INNER JOIN OINS ON OINS.insID=CTR1.InsID WHERE CTR1.ContractID=" & CInt(pContractID).ToString & " AND COALESCE(OINS.instLction,'')<>''"))
    End Function

    ''' <summary>Souche par défaut d'un type de document : la première de ce type</summary>
    Public Shared Function GetDefaultSerie(ByVal pObjType As SAPbobsCOM.BoObjectTypes) As Integer
        Return CInt(ObsaTix.Objets.xVal(GetSelect("SELECT MIN(Series) FROM NNM1 WHERE ObjectCode='" & CInt(pObjType).ToString & "'")))
    End Function

    ''' <summary>Intitulé d'une souche</summary>
    Public Shared Function GetIntituleSerie(ByVal pSeries As String, ByVal pObjType As SAPbobsCOM.BoObjectTypes) As String
        Return CStr(GetSelect("SELECT SeriesName FROM NNM1 WHERE Series=" & CInt(ObsaTix.Objets.xVal(pSeries)).ToString & " AND ObjectCode='" & CInt(pObjType).ToString & "'"))
    End Function

    ''' <summary>
    ''' Prix de l'article pour le partenaire : prix spécial, sinon sa liste de prix ; 0 sans prix
    ''' </summary>
    ''' <param name="pQuantity">sans effet ; gardé pour les appelants</param>
    ''' <param name="pDate">sans effet (prix du jour) ; gardé pour les appelants</param>
    Public Shared Function GetItemPrice(ByVal pItemCode As String, ByVal pCardCode As String, ByVal pQuantity As Double, ByVal pDate As Date) As Double
        Dim lItem As String = ObsaTix.Objets.StrClean(pItemCode)
        Dim lCard As String = ObsaTix.Objets.StrClean(pCardCode)
        Dim lPrice As Object = GetSelect("SELECT Price FROM OSPP WHERE ItemCode='" & lItem & "' AND CardCode='" & lCard & "'")
        If CStr(lPrice) = "" Then lPrice = GetSelect("SELECT ITM1.Price FROM ITM1 INNER JOIN OCRD ON OCRD.ListNum=ITM1.PriceList WHERE ITM1.ItemCode='" & lItem & "' AND OCRD.CardCode='" & lCard & "'")
        Return ObsaTix.Objets.xVal(lPrice)
    End Function

#End Region

#Region "Contrats de service, fiches équipement, devis"

    ''' <summary>Une ligne de contrat de service sauvegardée</summary>
    Public Structure structBackupLinkServiceContract_Line
        Public ItemCode As String
        Public InternalSerialNum As String
        Public ItemGroup As Object
        Public StartDate As Date
        Public EndDate As Date
        Public TerminationDate As Date
    End Structure

    ''' <summary>Type et lignes d'un contrat de service avant sa déliaison</summary>
    Public Structure structBackupLinkServiceContract
        Public ContractID As Integer
        Public ContractType As SAPbobsCOM.BoContractTypes
        Public ContractLines As List(Of structBackupLinkServiceContract_Line)
    End Structure

    ''' <summary>Les contrats déliés pour libérer une fiche équipement</summary>
    Public Structure structBackupLinkCustomerEquipmentCard
        Public InsID As Integer
        Public Contracts As List(Of structBackupLinkServiceContract)
    End Structure

    ''' <summary>
    ''' Passe le contrat en type groupe d'articles (groupe oItemGroupsDeLink) : ses lignes ne tiennent plus de fiche équipement
    ''' </summary>
    Private Shared Function DeLink(ByVal pContractID As Integer, ByRef pBackup As structBackupLinkServiceContract) As Boolean
        Dim lSC As SAPbobsCOM.ServiceContracts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        If Not lSC.GetByKey(pContractID) Then SetError("SBOTools.UnLink", -1, "Contrat de service " & pContractID.ToString & " introuvable.") : Return False
        pBackup.ContractID = pContractID
        pBackup.ContractType = lSC.ContractType
        pBackup.ContractLines = New List(Of structBackupLinkServiceContract_Line)
        For i As Integer = 0 To lSC.Lines.Count - 1
            lSC.Lines.SetCurrentLine(i)
            If lSC.Lines.InternalSerialNum = "" Then Continue For
            pBackup.ContractLines.Add(New structBackupLinkServiceContract_Line With {.ItemCode = lSC.Lines.ItemCode, .InternalSerialNum = lSC.Lines.InternalSerialNum, .ItemGroup = lSC.Lines.ItemGroup, .StartDate = lSC.Lines.StartDate, .EndDate = lSC.Lines.EndDate, .TerminationDate = lSC.Lines.TerminationDate})
        Next
        lSC.ContractType = SAPbobsCOM.BoContractTypes.ct_ItemGroup
        For i As Integer = 0 To lSC.Lines.Count - 1
            lSC.Lines.SetCurrentLine(i)
            lSC.Lines.ItemGroup = oItemGroupsDeLink
        Next
        If lSC.Update() <> 0 Then SetDIError("SBOTools.UnLink(" & pContractID.ToString & ")") : Return False
        ' As ScindeContrat does, the lines keep no equipment and only the first one stays.
        Dim lID As String = pContractID.ToString
        SQLExec("UPDATE CTR1 SET ManufSN=NULL, InternalSN=NULL, ItemCode=NULL, ItemName=NULL, InsID=NULL WHERE ContractID=" & lID)
        SQLExec("DELETE FROM CTR1 WHERE ContractID=" & lID & " AND Line>(SELECT MIN(Line) FROM CTR1 WHERE ContractID=" & lID & ")")
        Return True
    End Function

    ''' <summary>
    ''' Remet au contrat son type et ses lignes sauvegardés ; les dates des lignes ne dépassent pas celles du contrat
    ''' </summary>
    Private Shared Function ReLink(ByVal pBackup As structBackupLinkServiceContract) As Boolean
        Dim lSC As SAPbobsCOM.ServiceContracts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        If Not lSC.GetByKey(pBackup.ContractID) Then SetError("SBOTools.ReLink", -1, "Contrat de service " & pBackup.ContractID.ToString & " introuvable.") : Return False
        lSC.ContractType = pBackup.ContractType
        For Each lLine As structBackupLinkServiceContract_Line In pBackup.ContractLines
            If lSC.Lines.InternalSerialNum <> "" Then lSC.Lines.Add()
            lSC.Lines.ItemCode = lLine.ItemCode
            lSC.Lines.InternalSerialNum = lLine.InternalSerialNum
            lSC.Lines.ItemGroup = lLine.ItemGroup
            lSC.Lines.StartDate = lLine.StartDate
            lSC.Lines.EndDate = If(lLine.EndDate <= lSC.EndDate, lLine.EndDate, lSC.EndDate)
            lSC.Lines.TerminationDate = If(lLine.TerminationDate <= lSC.TerminationDate, lLine.TerminationDate, lSC.TerminationDate)
        Next
        If lSC.Update() <> 0 Then SetDIError("SBOTools.ReLink(" & pBackup.ContractID.ToString & ")") : Return False
        Return True
    End Function

    ''' <summary>
    ''' Délie le contrat de ses fiches équipement (sauvegarde dans colBackupLinkServiceContract)
    ''' </summary>
    Public Shared Function UnLinkServiceContract(ByVal pContractID As Object) As Boolean
        Dim lKey As String = CStr(pContractID)
        Dim lBackup As New structBackupLinkServiceContract
        If Not DeLink(CInt(pContractID), lBackup) Then Return False
        ' A contract unlinked twice keeps the backup taken while it was still linked.
        If Not colBackupLinkServiceContract.Contains(lKey) Then colBackupLinkServiceContract.Add(lBackup, lKey)
        AddLog("SBOTools.UnLinkServiceContract(" & lKey & ") Ok", 5)
        Return True
    End Function

    ''' <summary>
    ''' Relie le contrat délié par UnLinkServiceContract ; l'appelant retire la sauvegarde après validation
    ''' </summary>
    Public Shared Function ReLinkServiceContract(ByVal pContractID As Object) As Boolean
        Dim lKey As String = CStr(pContractID)
        If Not colBackupLinkServiceContract.Contains(lKey) Then SetError("SBOTools.ReLinkServiceContract", -1, "Contrat de service " & lKey & " non délié.") : Return False
        If Not ReLink(colBackupLinkServiceContract.Item(lKey)) Then Return False
        AddLog("SBOTools.ReLinkServiceContract(" & lKey & ") Ok", 5)
        Return True
    End Function

    ''' <summary>
    ''' Délie des contrats de service la fiche équipement (sauvegarde dans colBackupLinkCustomerEquipmentCard)
    ''' </summary>
    Public Shared Function UnLinkCustomerEquipmentCard(ByVal pInsID As Object) As Boolean
        Dim lKey As String = CStr(pInsID)
        Dim lBackup As New structBackupLinkCustomerEquipmentCard With {.InsID = CInt(pInsID), .Contracts = New List(Of structBackupLinkServiceContract)}
        Dim lRS As SAPbobsCOM.Recordset = Query("SELECT DISTINCT ContractID FROM CTR1 WHERE InsID=" & CInt(pInsID).ToString)
        Do While Not lRS.EoF
            Dim lContract As New structBackupLinkServiceContract
            If Not DeLink(CInt(lRS.Fields.Item(0).Value), lContract) Then Return False
            lBackup.Contracts.Add(lContract)
            ' Each contract is delinked as by UnLinkServiceContract too: the caller that rebuilds it removes it.
            If Not colBackupLinkServiceContract.Contains(CStr(lContract.ContractID)) Then colBackupLinkServiceContract.Add(lContract, CStr(lContract.ContractID))
            lRS.MoveNext()
        Loop
        If colBackupLinkCustomerEquipmentCard.Contains(lKey) Then
            ' Contracts already unlinked for this card stay in the first backup.
            CType(colBackupLinkCustomerEquipmentCard.Item(lKey), structBackupLinkCustomerEquipmentCard).Contracts.AddRange(lBackup.Contracts)
        Else
            colBackupLinkCustomerEquipmentCard.Add(lBackup, lKey)
        End If
        AddLog("SBOTools.UnLinkCustomerEquipmentCard(" & lKey & ") Ok", 5)
        Return True
    End Function

    ''' <summary>
    ''' Relie aux contrats la fiche équipement déliée par UnLinkCustomerEquipmentCard, puis retire sa sauvegarde
    ''' (les appelants ne retirent que celle d'une fiche reliée à la main) : un nouveau délinkage repart de zéro
    ''' </summary>
    Public Shared Function ReLinkCustomerEquipmentCard(ByVal pInsID As Object) As Boolean
        Dim lKey As String = CStr(pInsID)
        If Not colBackupLinkCustomerEquipmentCard.Contains(lKey) Then SetError("SBOTools.ReLinkCustomerEquipmentCard", -1, "Fiche équipement " & lKey & " non déliée.") : Return False
        For Each lContract As structBackupLinkServiceContract In CType(colBackupLinkCustomerEquipmentCard.Item(lKey), structBackupLinkCustomerEquipmentCard).Contracts
            If Not ReLink(lContract) Then Return False
        Next
        colBackupLinkCustomerEquipmentCard.Remove(lKey)
        AddLog("SBOTools.ReLinkCustomerEquipmentCard(" & lKey & ") Ok", 5)
        Return True
    End Function

    ''' <summary>
    ''' Recale la prochaine clé des contrats de service (ONNM, objet 190) sur le plus grand ContractID
    ''' </summary>
    Public Shared Function CorrectServiceContractNextKey() As Boolean
        Try
            SQLExec("UPDATE ONNM SET AutoKey=(SELECT COALESCE(MAX(ContractID),0)+1 FROM OCTR) WHERE ObjectCode='190'")
            Return True
        Catch ex As Exception
            SetError("SBOTools.CorrectServiceContractNextKey", -1, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>Copie l'en-tête d'un contrat de service dans un autre</summary>
    Public Shared Sub CopyInfosOfCS(ByVal pSource As SAPbobsCOM.ServiceContracts, ByVal pDestination As SAPbobsCOM.ServiceContracts)
        pDestination.CustomerCode = pSource.CustomerCode
        pDestination.ContractTemplate = pSource.ContractTemplate
        pDestination.ContractType = pSource.ContractType
        pDestination.ServiceType = pSource.ServiceType
        pDestination.StartDate = pSource.StartDate
        pDestination.EndDate = pSource.EndDate
        pDestination.TerminationDate = pSource.TerminationDate
        pDestination.Description = pSource.Description
        pDestination.Remarks = pSource.Remarks
        pDestination.Owner = pSource.Owner
    End Sub

    ''' <summary>Nouveau contrat de service, non enregistré, avec l'en-tête du contrat source</summary>
    Public Shared Function CopyServiceContracts(ByVal pSource As SAPbobsCOM.ServiceContracts) As SAPbobsCOM.ServiceContracts
        Dim lCopy As SAPbobsCOM.ServiceContracts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        CopyInfosOfCS(pSource, lCopy)
        Return lCopy
    End Function

    ''' <summary>Copie les champs utilisateur d'un objet DI dans un autre</summary>
    Private Shared Sub CopyUserFields(ByVal pSource As SAPbobsCOM.Fields, ByVal pDestination As SAPbobsCOM.Fields)
        For i As Integer = 0 To pSource.Count - 1
            pDestination.Item(pSource.Item(i).Name).Value = pSource.Item(i).Value
        Next
    End Sub

    ''' <summary>
    ''' Copie un devis (fermé) dans un nouveau devis ouvert de la souche pSeries
    ''' </summary>
    ''' <param name="pUserFields">copier aussi les champs utilisateur</param>
    ''' <returns>le DocEntry du nouveau devis, "" en cas d'échec (LastErrorString)</returns>
    Public Shared Function DuplicateClosedQuotations(ByVal pDocEntry As String, ByVal pSeries As Integer, Optional ByVal pUserFields As Boolean = True) As String
        Return CopyQuotation(pDocEntry, pSeries, pUserFields, Nothing)
    End Function

    ''' <summary>Copie de devis ; pCardCode, s'il est donné, remplace le partenaire</summary>
    Private Shared Function CopyQuotation(ByVal pDocEntry As String, ByVal pSeries As Integer, ByVal pUserFields As Boolean, ByVal pCardCode As String) As String
        Dim lSource As SAPbobsCOM.Documents = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
        If Not lSource.GetByKey(CInt(pDocEntry)) Then SetError("SBOTools.DuplicateClosedQuotations", -1, "Devis " & pDocEntry & " introuvable.") : Return ""
        Dim lCopy As SAPbobsCOM.Documents = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
        lCopy.Series = pSeries
        lCopy.CardCode = If(pCardCode, lSource.CardCode)
        lCopy.DocDate = Today
        lCopy.DocDueDate = Today
        lCopy.ShipToCode = lSource.ShipToCode
        lCopy.NumAtCard = lSource.NumAtCard
        lCopy.SalesPersonCode = lSource.SalesPersonCode
        lCopy.JournalMemo = lSource.JournalMemo
        lCopy.PaymentMethod = lSource.PaymentMethod
        lCopy.PaymentGroupCode = lSource.PaymentGroupCode
        lCopy.TransportationCode = lSource.TransportationCode
        lCopy.Project = lSource.Project
        lCopy.Indicator = lSource.Indicator
        ' The partner's own addresses, tax number and channel stay only with the same partner.
        If lCopy.CardCode = lSource.CardCode Then
            lCopy.PayToCode = lSource.PayToCode
            lCopy.Address = lSource.Address
            lCopy.FederalTaxID = lSource.FederalTaxID
            lCopy.BPChannelCode = lSource.BPChannelCode
            lCopy.BPChannelContact = lSource.BPChannelContact
        End If
        If pUserFields Then CopyUserFields(lSource.UserFields.Fields, lCopy.UserFields.Fields)
        For i As Integer = 0 To lSource.Lines.Count - 1
            lSource.Lines.SetCurrentLine(i)
            If i > 0 Then lCopy.Lines.Add()
            lCopy.Lines.ItemCode = lSource.Lines.ItemCode
            lCopy.Lines.ItemDescription = lSource.Lines.ItemDescription
            lCopy.Lines.Quantity = lSource.Lines.Quantity
            lCopy.Lines.UnitPrice = lSource.Lines.UnitPrice
            lCopy.Lines.VatGroup = lSource.Lines.VatGroup
            lCopy.Lines.SalesPersonCode = lSource.Lines.SalesPersonCode
            If pUserFields Then CopyUserFields(lSource.Lines.UserFields.Fields, lCopy.Lines.UserFields.Fields)
        Next
        If lCopy.Add() <> 0 Then SetDIError("SBOTools.DuplicateClosedQuotations(" & pDocEntry & ")") : Return ""
        Dim lNew As String = SBOcomp.GetNewObjectKey()
        AddLog("SBOTools.DuplicateClosedQuotations(" & pDocEntry & ") : devis " & lNew, 5)
        Return lNew
    End Function

    ''' <summary>
    ''' Met à jour le devis modèle (partenaire, adresse de livraison, un ou deux champs utilisateur).
    ''' Un devis fermé, ou dont le partenaire change, est d'abord copié dans la souche pSeries.
    ''' </summary>
    ''' <param name="pKey">DocEntry du devis</param>
    ''' <param name="pCardCodeChange">pCardCode remplace le partenaire</param>
    ''' <param name="pShipToChange">pShipToCode remplace l'adresse de livraison</param>
    ''' <param name="pUserFields">la copie garde les champs utilisateur</param>
    ''' <param name="pUdf2Change">pUdf2 reçoit pUdf2Value</param>
    ''' <returns>le DocEntry du devis mis à jour (celui reçu ou sa copie), "" en cas d'échec</returns>
    Public Shared Function QuotationSuperUpdate(ByVal pKey As String, ByVal pCardCode As String, ByVal pCardCodeChange As Boolean, ByVal pShipToChange As Boolean, ByVal pShipToCode As String, ByVal pUdf As String, ByVal pUdfValue As String, ByVal pSeries As Integer, Optional ByVal pUserFields As Boolean = True, Optional ByVal pUdf2Change As Boolean = False, Optional ByVal pUdf2 As String = "", Optional ByVal pUdf2Value As String = "") As String
        Dim lKey As String = pKey
        Dim lRS As SAPbobsCOM.Recordset = Query("SELECT DocStatus, CardCode FROM OQUT WHERE DocEntry=" & CInt(pKey).ToString)
        If lRS.EoF Then SetError("SBOTools.QuotationSuperUpdate", -1, "Devis " & pKey & " introuvable.") : Return ""
        ' The host does not let a document change its partner, and a closed quotation cannot be
        ' updated: both are copied first.
        If CStr(lRS.Fields.Item(0).Value) = "C" OrElse (pCardCodeChange AndAlso CStr(lRS.Fields.Item(1).Value) <> pCardCode) Then
            lKey = CopyQuotation(pKey, pSeries, pUserFields, If(pCardCodeChange, pCardCode, Nothing))
            If lKey = "" Then Return ""
        End If
        Dim lQuote As SAPbobsCOM.Documents = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
        If Not lQuote.GetByKey(CInt(lKey)) Then SetError("SBOTools.QuotationSuperUpdate", -1, "Devis " & lKey & " introuvable.") : Return ""
        If pShipToChange Then lQuote.ShipToCode = pShipToCode
        If pUdf <> "" Then lQuote.UserFields.Fields.Item(pUdf).Value = pUdfValue
        If pUdf2Change AndAlso pUdf2 <> "" Then lQuote.UserFields.Fields.Item(pUdf2).Value = pUdf2Value
        If lQuote.Update() <> 0 Then SetDIError("SBOTools.QuotationSuperUpdate(" & lKey & ")") : Return ""
        Return lKey
    End Function

#End Region

#Region "Objets DI"

    ''' <summary>Objets DI</summary>
    Public Class DI
        ''' <summary>
        ''' Donne les objets métier d'une société et les libère à la fin du Using
        ''' </summary>
        Public Class BusinessObjectManager
            Implements IDisposable

            Private ReadOnly mCompany As SAPbobsCOM.Company
            Private ReadOnly mObjects As New List(Of Object)

            ''' <param name="pCompany">la société, Nothing pour SBOTools.SBOcomp</param>
            Public Sub New(ByVal pCompany As SAPbobsCOM.Company)
                mCompany = If(pCompany, SBOcomp)
            End Sub

            Public Function GetBusinessObject(ByVal pType As SAPbobsCOM.BoObjectTypes) As Object
                Dim lObject As Object = mCompany.GetBusinessObject(pType)
                mObjects.Add(lObject)
                Return lObject
            End Function

            Public Sub Dispose() Implements IDisposable.Dispose
                For Each lObject As Object In mObjects
                    If Runtime.InteropServices.Marshal.IsComObject(lObject) Then Runtime.InteropServices.Marshal.ReleaseComObject(lObject)
                Next
                mObjects.Clear()
            End Sub
        End Class
    End Class

#End Region

#Region "Traductions"

    ''' <summary>Textes des menus (traduction)</summary>
    Public Class MenuStrings
    End Class

    ''' <summary>Textes des formulaires (traduction)</summary>
    Public Class FormStrings
    End Class

#End Region

End Class
