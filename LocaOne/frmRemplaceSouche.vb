' Lets a user pick a numbering series ("souche") used by service contracts in the user table
' IXVINOR_CONTRATSERVICE and write another series of the same document type into all of those
' contracts. frmRemplaceSouche_Load builds the screen from inline XML under a unique uid and hands
' that uid to InitCombos. InitCombos fills the source combo and then calls cSoucheIni_Select,
' which refills the target combo from the chosen source series. After that, the item event handler
' routes user actions by item uid: a change of source combo reruns cSoucheIni_Select, and the OK
' button runs bOK_Click, which reads both combos and updates the matching table rows one by one.
Imports System.Xml
Imports LorriNo.SBOTools

Module frmRemplaceSouche
    ''' <summary>
    ''' Module-wide counter shared by every open copy of the screen; in this module it is read and
    ''' increased only in frmRemplaceSouche_Load.
    ''' </summary>
    Public IXVINOR_RemplSouche_Count As Integer = 0
    ''' <summary>
    ''' Only two cases are handled: a click on bOK and a selection in cSoucheIni. Every other event
    ''' type and item falls through without action, and pBubbleEvent is never changed, so the
    ''' client's own handling always continues.
    ''' </summary>
    Public Sub frmRemplaceSouche_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Select Case pEvent.ItemUID
                    Case "bOK"
                        bOK_Click(pFormUID)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Select Case pEvent.ItemUID
                    Case "cSoucheIni"
                        cSoucheIni_Select(pFormUID)
                End Select
        End Select
    End Sub
    ''' <summary>
    ''' The form definition is an XML string built in code rather than read from disk, so the
    ''' picture path is the only runtime piece spliced into it besides the uid.
    ''' </summary>
    Public Sub frmRemplaceSouche_Load()
        Dim sPath As String
        Dim oXmlDoc As New System.Xml.XmlDocument
        Try
            'Chargement du fichier de d'interface
            sPath = "IXVINOR_RemplSouche" & IXVINOR_RemplSouche_Count.ToString
            ' The counter gives each opened screen its own uid, for example "IXVINOR_RemplSouche0"
            ' and then "IXVINOR_RemplSouche1", so several copies can be open together. It only
            ' grows while the add-on runs.
            IXVINOR_RemplSouche_Count = IXVINOR_RemplSouche_Count + 1

            'LECTURE DU FICHIER XML
            oXmlDoc.InnerXml = "<?xml version=""1.0"" encoding=""UTF-16"" ?>" & _
                                "<Application>" & _
                                "<forms>" & _
                                "<action type=""add"">" & _
                                "<form appformnumber=""-1"" FormType=""IXVINOR_RemplSouche"" type=""4"" BorderStyle=""4""" & _
                                " uid=""SBOFormEditor_13"" title=""Remplacement de souche"" visible=""1"" default_button=""""" & _
                                " pane=""0"" color=""0"" left=""473"" top=""169"" width=""431"" height=""151"" client_width=""423""" & _
                                " client_height=""124"" AutoManaged=""0"" SupportedModes=""15"" ObjectType="""">" & _
                                "<datasources>" & _
                                "<dbdatasources>" & _
                                "<action type=""add""/>" & _
                                "</dbdatasources>" & _
                                "<userdatasources>" & _
                                "<action type=""add""/>" & _
                                "</userdatasources>" & _
                                "</datasources>" & _
                                "<Menus/>" & _
                                "<items>" & _
                                "<action type=""add"">" & _
                                "<item uid=""img"" type=""117"" left=""27"" tab_order=""0"" width=""43"" top=""23"" height=""45"" visible=""1""" & _
                                " enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0"" description="""" linkto=""""" & _
                                " forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                                "<AutoManagedAttribute/>" & _
                                "<specific picture=""" & AppPath & "flèches.jpg"">" & _
                                "<databind databound=""0"" table="""" alias=""""/>" & _
                                "</specific>" & _
                                "</item>" & _
                                           "<item uid=""label1"" type=""8"" left=""86"" tab_order=""0"" width=""180"" top=""29"" height=""14""" & _
                                           " visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0""" & _
                                           " description="""" linkto=""cSoucheIni"" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1""" & _
                                           " supp_zeros=""0"" AffectsFormMode=""1"">" & _
                                           "<AutoManagedAttribute/>" & _
                                           "<specific caption=""Pour tous les contrats ayant la souche""/>" & _
                                           "</item>" & _
                                           "<item uid=""cSoucheIni"" type=""113"" left=""269"" tab_order=""0"" width=""130"" top=""30"" height=""14""" & _
                                           " visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""1"" right_just=""0""" & _
                                           " description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1""" & _
                                           " supp_zeros=""0"" AffectsFormMode=""1"">" & _
                                           "<AutoManagedAttribute/>" & _
                                           "<specific AffectsFormMode=""1"" TabOrder=""0"">" & _
                                           "<ValidValues>" & _
                                           "<action type=""add""/>" & _
                                           "</ValidValues>" & _
                                           "<databind databound=""0"" table="""" alias=""""/>" & _
                                           "</specific>" & _
                                           "</item>" & _
                                           "<item uid=""label2"" type=""8"" left=""86"" tab_order=""0"" width=""180"" top=""52"" height=""14""" & _
                                           " visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0""" & _
                                           " description="""" linkto=""cSoucheFin"" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1""" & _
                                           " supp_zeros=""0"" AffectsFormMode=""1"">" & _
                                           "<AutoManagedAttribute/>" & _
                                           "<specific caption=""Remplacer par la souche""/>" & _
                                           "</item>" & _
                                           "<item uid=""cSoucheFin"" type=""113"" left=""269"" tab_order=""0"" width=""130"" top=""51"" height=""14""" & _
                                           " visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""1"" right_just=""0""" & _
                                           " description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1""" & _
                                           " supp_zeros=""0"" AffectsFormMode=""1"">" & _
                                           "<AutoManagedAttribute/>" & _
                                           "<specific AffectsFormMode=""1"" TabOrder=""0"">" & _
                                           "<ValidValues>" & _
                                           "<action type=""add""/>" & _
                                           "</ValidValues>" & _
                                           "<databind databound=""0"" table="""" alias=""""/>" & _
                                           "</specific>" & _
                                           "</item>" & _
                                           "<item uid=""bOK"" type=""4"" left=""272"" tab_order=""0"" width=""65"" top=""94"" height=""19""" & _
                                           " visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0"" description=""""" & _
                                           " linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0""" & _
                                           " AffectsFormMode=""1"">" & _
                                           "<AutoManagedAttribute/>" & _
                                           "<specific caption=""OK""/>" & _
                                           "</item>" & _
                                           "<item uid=""cSoucheIni"" type=""113"" left=""90"" width=""300"" top=""23"" height=""14"" visible=""1"" enabled=""1""/>" & _
                                           "<item uid=""cSoucheFin"" type=""113"" left=""90"" width=""300"" top=""54"" height=""14"" visible=""1"" enabled=""1""/>" & _
                                           "<item uid=""2"" type=""4"" left=""342"" tab_order=""0"" width=""65"" top=""94"" height=""19"" visible=""1""" & _
                                           " enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0"" description=""""" & _
                                           " linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0""" & _
                                           " AffectsFormMode=""1"">" & _
                                           "<AutoManagedAttribute/>" & _
                                           "<specific caption=""Interrompre""/>" & _
                                           "</item>" & _
                                           "</action>" & _
                                           "</items>" & _
                                           "<ChooseFromListCollection>" & _
                                           "<action type=""add"">" & _
                                           "<ChooseFromList UniqueID=""-1"" ObjectType=""-1"" MultiSelection=""0"" IsSystem=""1""/>" & _
                                           "</action>" & _
                                           "</ChooseFromListCollection>" & _
                                           "<DataBrowser/>" & _
                                           "<Settings Enabled=""0""/>" & _
                                           "</form>" & _
                                           "</action>" & _
                                           "</forms>" & _
                                           "</Application>"
            ' Overwrites the fixed uid written in the XML with the counter-based name, so the form
            ' is created under sPath and SBOforms can later find it by that same string.
            oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = sPath

            'Chargement de la form
            FormXMLLoadSettings("LocaOne", oXmlDoc, True, False)
            SBOapp.LoadBatchActions(oXmlDoc.InnerXml)

            ' Must come after LoadBatchActions, because InitCombos finds the combos through
            ' SBOforms.Item(sPath), and that lookup only works once the form exists.
            InitCombos(sPath)

        Catch ex As Exception
            ' Any failure, including a bad XML load, ends here as a status bar error; the counter
            ' was already increased, so the next attempt uses a new uid.
            StatusBarSetText("LocaOne : frmRemplaceSouche_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 5, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub
    ''' <summary>
    ''' Replaces the source series with the target series on every contract whose U_Souche equals
    ''' the source value. If either combo has no selection, Selected is Nothing and the resulting
    ''' exception is caught and reported below.
    ''' </summary>
    Public Sub bOK_Click(ByVal pFormUID As String)
        Dim oProg As SAPbouiCOM.ProgressBar = Nothing
        Try

            Dim oRsData As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim oUTable As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item("IXVINOR_CONTRATSERVICE")
            Dim oCIni As SAPbouiCOM.ComboBox = SBOforms.Item(pFormUID).Items.Item("cSoucheIni").Specific
            Dim oCFin As SAPbouiCOM.ComboBox = SBOforms.Item(pFormUID).Items.Item("cSoucheFin").Specific

            ' Single quotes in the selected value are doubled before it goes inside the SQL
            ' literal, so the quote cannot end the string early.
            oRsData.DoQuery("SELECT Code FROM [@IXVINOR_CONTRATSERVICE] WHERE U_Souche='" & oCIni.Selected.Value.ToString.Replace("'", "''") & "'")
            ' The bar's maximum is the number of matching contracts, so each updated row moves it
            ' one step; zero matches still creates and stops a bar.
            oProg = SBOapp.StatusBar.CreateProgressBar("Mise à jour des contrats de service en cours...", oRsData.RecordCount, False)
            oProg.Value = 0
            While Not oRsData.EoF
                ' Each contract is reloaded through the UserTable object by its Code because field
                ' changes can only be written back with Update after GetByKey.
                If Not oUTable.GetByKey(oRsData.Fields.Item("Code").Value) Then
                    Throw New Exception(SBOcomp.GetLastErrorDescription())
                End If
                ' The target value is read on every loop pass; choosing the same series as source
                ' and target still rewrites each row with its unchanged value.
                oUTable.UserFields.Fields.Item("U_Souche").Value = oCFin.Selected.Value.ToString
                ' A failing Update throws and ends the loop. No transaction is opened here, so
                ' contracts updated before the failure keep their new series.
                If oUTable.Update() <> 0 Then
                    Throw New Exception(SBOcomp.GetLastErrorDescription())
                End If
                ' The guard keeps the bar from going past Maximum if more rows are read than
                ' RecordCount reported.
                If oProg.Value < oProg.Maximum Then oProg.Value = oProg.Value + 1
                oRsData.MoveNext()
            End While
            oProg.Stop()

            StatusBarSetText("LocaOne : Mise à jour des contrats de service terminée.", 5, SAPbouiCOM.BoStatusBarMessageType.smt_Success)

        Catch ex As Exception
            StatusBarSetText("LocaOne : bOK_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 5, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            ' The bar may not exist yet if the error occurred before CreateProgressBar; otherwise
            ' it is stopped here so it does not stay on screen.
            If Not oProg Is Nothing Then
                oProg.Stop()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the target combo so it offers only series that belong to the same object type as
    ''' the selected source series, and preselects the source series itself.
    ''' </summary>
    Public Sub cSoucheIni_Select(ByVal pFormUID As String)
        Dim oRsData As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim oCFin As SAPbouiCOM.ComboBox = SBOforms.Item(pFormUID).Items.Item("cSoucheFin").Specific
        Dim oCIni As SAPbouiCOM.ComboBox = SBOforms.Item(pFormUID).Items.Item("cSoucheIni").Specific
        Dim iObjectCode As Integer

        ' Reached with no selection when InitCombos found no series; the target combo is then left
        ' exactly as it was.
        If oCIni.Selected Is Nothing Then
            Exit Sub
        End If

        ' Looks up the object type of the selected series in NNM1; when no row matches, 0 is used
        ' and the next query lists only series with that object code.
        oRsData.DoQuery("SELECT ObjectCode FROM NNM1 WHERE Series='" & oCIni.Selected.Value.ToString.Replace("'", "''") & "'")
        If oRsData.EoF Then
            iObjectCode = 0
        Else
            iObjectCode = oRsData.Fields.Item("ObjectCode").Value
        End If
        ' Removing index 0 until the count reaches zero empties the list whatever its size, so
        ' entries from an earlier source selection do not remain.
        While oCFin.ValidValues.Count > 0
            oCFin.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
        End While

        ' iObjectCode is an Integer, so it goes into the SQL text as plain digits without quotes.
        oRsData.DoQuery("SELECT Series, SeriesName, ObjectCode FROM NNM1 WHERE ObjectCode=" & iObjectCode.ToString & " ORDER BY Series")
        While Not oRsData.EoF
            ' The display text is the series name followed by the BoObjectTypes member name for
            ' the object code in parentheses, or the bare number when no enum member has that
            ' value.
            oCFin.ValidValues.Add(oRsData.Fields.Item("Series").Value.ToString, oRsData.Fields.Item("SeriesName").Value.ToString & " (" & CType(CInt(oRsData.Fields.Item("ObjectCode").Value), SAPbobsCOM.BoObjectTypes).ToString & ")")
            oRsData.MoveNext()
        End While
        ' The target starts out equal to the source, so pressing OK without changing it leaves
        ' U_Souche values as they were.
        oCFin.Select(oCIni.Selected.Value, SAPbouiCOM.BoSearchKey.psk_ByValue)

        'Libère la mémoire
        oRsData = Nothing
        ' Forcing a collection right after dropping the reference lets the recordset wrapper be
        ' finalized at this point instead of at some later collection.
        GC.Collect()
    End Sub
    ''' <summary>
    ''' Fills the source combo with each non-empty, non-zero series found in the contract table,
    ''' selects the first one, then fills the target combo through cSoucheIni_Select.
    ''' </summary>
    Public Sub InitCombos(ByVal pFormUID As String)
        Dim oRsData As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim oCIni As SAPbouiCOM.ComboBox = SBOforms.Item(pFormUID).Items.Item("cSoucheIni").Specific
        While oCIni.ValidValues.Count > 0
            oCIni.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
        End While
        ' The LEFT JOIN keeps contract series that have no NNM1 row; for those, SeriesName and
        ' ObjectCode come back empty.
        oRsData.DoQuery("SELECT DISTINCT U_Souche, SeriesName, ObjectCode FROM [@IXVINOR_CONTRATSERVICE] LEFT JOIN NNM1 ON Series=U_Souche WHERE U_Souche IS NOT NULL AND U_Souche<>'' AND U_Souche<>0 ORDER BY U_Souche")
        Dim sVarTmp As String
        Dim sSerieLast As String = ""
        While Not oRsData.EoF
            sVarTmp = oRsData.Fields.Item("U_Souche").Value.ToString
            ' Because rows are sorted by U_Souche, equal series are adjacent, and comparing with
            ' the previous value adds each series once. For example, rows 5, 5, 7 give two
            ' entries, 5 and 7, even if DISTINCT returned 5 twice with different joined columns.
            If sVarTmp <> sSerieLast Then
                ' Val turns an empty ObjectCode from an unmatched join into 0, so CInt does not
                ' fail on it, unlike the direct CInt used in cSoucheIni_Select, whose rows always
                ' come from NNM1.
                oCIni.ValidValues.Add(oRsData.Fields.Item("U_Souche").Value.ToString, oRsData.Fields.Item("SeriesName").Value.ToString & " (" & CType(CInt(Val(oRsData.Fields.Item("ObjectCode").Value.ToString)), SAPbobsCOM.BoObjectTypes).ToString & ")")
            End If
            sSerieLast = sVarTmp
            oRsData.MoveNext()
        End While
        ' Picks the first series in sorted order by default; with an empty list, a status message
        ' is shown instead and nothing is selected.
        If oCIni.ValidValues.Count > 0 Then
            oCIni.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
        Else
            SetStatusBarMessage("LocaOne : Aucun contrat de service avec une souche spécifique n'a été trouvé...", 20, True)
        End If
        ' Called directly rather than relying on the selection event, so the target combo is
        ' filled as soon as the form opens; with no selection it returns at once.
        cSoucheIni_Select(pFormUID)

        'Libère la mémoire
        oRsData = Nothing
        GC.Collect()
    End Sub
End Module
