' Runs a one-pane cancellation assistant in the SAP Business One UI. Load builds the form from an
' XML definition, fills the type and user filter combos, and calls loadSelect to fill the grid
' with operations that can be cancelled. ItemEvent sends clicks, combo changes, double-clicks and
' close events to the handlers. Selecting a grid row enables the finish button and lists the
' contracts and serial numbers that operation touched. Finishing reads the stored XML of the
' selected operation, asks for confirmation and runs its cancellation. The sort column, sort
' direction and refresh-suppression flag are module fields, so every open instance of the form
' shares them.
Imports LorriNo
Imports ObsaTix
Public Module frmAssistantAnnulations

    ''' <summary>
    ''' Keeps an operation only if its id, cast to integer, is the highest among operations not yet
    ''' cancelled (U_Annule='N') that touch any of its Type*IdElement keys, or if it has no element
    ''' rows. So only the latest open operation on a given contract or serial can be picked. The
    ''' aliases become grid column UIDs that the sort and "Type" column code rely on. The string
    ''' ends inside the WHERE clause so loadSelect can append " and ..." filters.
    ''' </summary>
    Dim frmAssistantAnnulations_Reqsql_Load As String = "select T1.U_IDOperation as 'Numéro Opération', T1.U_Type as Type, T1.U_DateOperation as Date,T1.U_HeureOperation as Heure, T1.U_USer as Utilisateur, T1.U_poste as Poste  from [@IXVINOR_DataAnnulation] T1 left join [@IXVINOR_ELEMENTSANNULE] T4 on T4.U_IdOperation=T1.U_IdOperation where (cast(T1.u_idoperation as integer) in ( select max(cast(T2.U_IdOperation as integer)) from [@IXVINOR_ELEMENTSANNULE] T2 inner join [@IXVINOR_DataAnnulation] T4 on T4.U_IdOperation=T2.U_IdOperation where T4.U_Annule='N' and cast(T2.U_Type as varchar(2))+'*'+cast(T2.U_IdElement as varchar(10)) in ( select cast(T3.U_Type as varchar(2))+'*'+cast(T3.U_IdElement as varchar(10)) from [@IXVINOR_ELEMENTSANNULE] T3 WHERE T3.u_idoperation=T1.u_idoperation ) )       or T4.U_IdOperation IS NULL) "

    ''' <summary>
    ''' Suffix for each new form UID, so successive openings get IXVINOR_FAsAnn0, IXVINOR_FAsAnn1
    ''' and so on.
    ''' </summary>
    Public IXVINOR_FAssAnn_Count As Integer
    ''' <summary>
    ''' Pane count; with 1 the assistant starts on its last pane, so bSuivant finishes straight
    ''' away.
    ''' </summary>
    Private Const frmAssistantAnnulation_NbEcran As Integer = 1
    ''' <summary>
    ''' Grid column alias placed in brackets in the ORDER BY; a header click changes it.
    ''' </summary>
    Public frmAssistantAnnulation_OrderBy As String = ""
    Public frmAssistantAnnulation_OrderBy_ASC As Boolean = True
    ''' <summary>
    ''' Raised during Load while combos get their values and defaults, so the combo-select events
    ''' raised meanwhile do not run the query early.
    ''' </summary>
    Public frmAssistantAnnulation_SkipAutoActu As Boolean = False

    ''' <summary>
    ''' Routes UI events for assistant forms by item and event type; pBubbleEvent is left untouched,
    ''' so no event is blocked.
    ''' </summary>
    Public Sub frmAssistantAnnulation_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)

        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "gSelection"
                        frmAssistantAnnulation_gSelection_ItemPressed(pFormUID, pEvent)
                    Case "bSuivant"
                        frmAssistantAnnulation_bSuivant_Click(pFormUID)
                    Case "bPrecedent"
                        frmAssistantAnnulation_bPrecedent_Click(pFormUID)
                    Case "bActualise"
                        frmAssistantAnnulation_loadSelect(pFormUID)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                If frmAssistantAnnulation_SkipAutoActu = False Then
                    frmAssistantAnnulation_loadSelect(pFormUID)
                End If
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                If pEvent.ItemUID = "gSelection" Then
                    ' A double-click finishes only when bSuivant is enabled, which
                    ' gSelection_ItemPressed allows only while a row is selected.
                    If SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True Then
                        frmAssistantAnnulation_bSuivant_Click(pFormUID)
                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Saves the form's settings under the LocaOne key so FormXMLLoadSettings can
                ' restore them on the next Load.
                SBOTools.FormSaveSettings("LocaOne", pFormUID, True, False)
        End Select

    End Sub

    Public Sub frmAssistantAnnulation_Load()

        Dim oXmlDoc As New System.Xml.XmlDocument
        Dim Str_FUID As String
        Dim frmAssistantAnnulation As SAPbouiCOM.Form
        Dim qSBObob As SAPbobsCOM.SBObob
        Dim qRs As SAPbobsCOM.Recordset

        Try

            Str_FUID = "IXVINOR_FAsAnn" & IXVINOR_FAssAnn_Count.ToString
            ' The counter is already incremented when the parameter check below aborts, so that
            ' number is skipped.
            IXVINOR_FAssAnn_Count += 1

            ' Parameter row "1" must carry a non-zero delink group; otherwise the assistant stops
            ' before any form exists.
            SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").GetByKey("1")
            If SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_GrpDelnk").Value = 0 Then
                SBOapp.MessageBox("Le paramètre obligatoire ""Groupe utilisé pour delink"" n'est pas renseigné. Exécution de l'assistant impossible.", 1, "Ok")
                Exit Sub
            End If
            SBOTools.oItemGroupsDeLink = SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_GrpDelnk").Value

            oXmlDoc.Load(AppPath & "\frmAssANN.srf")
            ' Rewrites the image folder baked into the form definition to AppPath so images load
            ' from the install folder.
            oXmlDoc.InnerXml = oXmlDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
            ' Sets the unique UID before loading, so several assistants can be open together.
            oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = Str_FUID
            ' Settings are merged into the XML before LoadBatchActions creates the form from it.
            SBOTools.FormXMLLoadSettings("LocaOne", oXmlDoc, True, False)

            SBOapp.LoadBatchActions(oXmlDoc.InnerXml)

            frmAssistantAnnulation = SBOforms.Item(Str_FUID)


            ' Default order shows the newest operation numbers first. Because these are module
            ' fields, opening a new assistant also resets the sort of any already open.
            frmAssistantAnnulation_OrderBy = "Numéro Opération"
            frmAssistantAnnulation_OrderBy_ASC = False

            SBOforms.Item(Str_FUID).PaneLevel = 1
            ' With a single pane the next button is the finish button from the start; both buttons
            ' stay disabled until a row is selected.
            CType(SBOforms.Item(frmAssistantAnnulation.UniqueID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            SBOforms.Item(frmAssistantAnnulation.UniqueID).Items.Item("bPrecedent").Enabled = False
            SBOforms.Item(frmAssistantAnnulation.UniqueID).Items.Item("bSuivant").Enabled = False

            frmAssistantAnnulation_SkipAutoActu = True
            qSBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
            ' Returns the code/description pairs defined for the U_Type user field; the same list
            ' feeds the grid's Type column in loadSelect.
            qRs = qSBObob.GetFieldValidValues("@IXVINOR_DataAnnulation", "U_Type")
            Do Until qRs.EoF
                CType(frmAssistantAnnulation.Items("cTypeOpe").Specific, SAPbouiCOM.ComboBox).ValidValues.Add(qRs.Fields.Item(0).Value, qRs.Fields.Item(1).Value)
                qRs.MoveNext()
            Loop
            ' "-1" is the "all" entry; loadSelect adds no type filter for it.
            CType(frmAssistantAnnulation.Items("cTypeOpe").Specific, SAPbouiCOM.ComboBox).ValidValues.Add("-1", "Toutes les opérations")
            CType(frmAssistantAnnulation.Items("cTypeOpe").Specific, SAPbouiCOM.ComboBox).SelectExclusive("-1", SAPbouiCOM.BoSearchKey.psk_ByValue)
            ' Default range covers the last 14 days up to today, both ends inclusive in
            ' loadSelect.
            CType(frmAssistantAnnulation.Items("tDateDeb").Specific, SAPbouiCOM.EditText).Value = Date2Str(DateAdd(DateInterval.Day, -14, Now.Date))
            CType(frmAssistantAnnulation.Items("tDateFin").Specific, SAPbouiCOM.EditText).Value = Date2Str(Now.Date)

            ' Reuses the recordset from GetFieldValidValues to list users by code and name.
            qRs.DoQuery("select USER_CODE, U_NAME from OUSR")
            Do Until qRs.EoF
                CType(frmAssistantAnnulation.Items("cUser").Specific, SAPbouiCOM.ComboBox).ValidValues.Add(qRs.Fields.Item(0).Value, qRs.Fields.Item(1).Value)
                qRs.MoveNext()
            Loop
            ' "-1" again means no user filter.
            CType(frmAssistantAnnulation.Items("cUser").Specific, SAPbouiCOM.ComboBox).ValidValues.Add("-1", "Tous")
            CType(frmAssistantAnnulation.Items("cUser").Specific, SAPbouiCOM.ComboBox).SelectExclusive("-1", SAPbouiCOM.BoSearchKey.psk_ByValue)
            frmAssistantAnnulation_SkipAutoActu = False

            ' First query, run once all filters hold their defaults and auto-refresh is back on.
            frmAssistantAnnulation_loadSelect(Str_FUID)

        Catch ex As Exception
            Call SBOTools.SetStatusBarMessage("LocaOne : frmAssistantAnnulation_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 20, True)
        End Try

    End Sub

    ''' <summary>
    ''' Handles grid clicks: a header click sorts, a row click selects. It then refreshes the finish
    ''' button and the information box from the selection.
    ''' </summary>
    Public Sub frmAssistantAnnulation_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)

        Dim SourceGrid As SAPbouiCOM.Grid
        Dim ClientInt As String

        Try

            SourceGrid = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific

            SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").GetByKey("1")
            ClientInt = SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_ClientInt").Value.ToString

            ' Clicks on the row-header column are ignored for sorting and selection.
            If pEvent.ColUID <> "RowsHeader" Then
                ' Row -1 is a column header. Clicking the current sort column flips direction (Xor
                ' True); any other column becomes the sort key ascending. Example: sorted by
                ' "Numéro Opération" DESC, a click on "Date" gives Date ASC, and a second click
                ' gives Date DESC.
                If pEvent.Row = -1 Then
                    If pEvent.ColUID = frmAssistantAnnulation_OrderBy Then
                        frmAssistantAnnulation_OrderBy_ASC = frmAssistantAnnulation_OrderBy_ASC Xor True
                    Else
                        frmAssistantAnnulation_OrderBy = pEvent.ColUID
                        frmAssistantAnnulation_OrderBy_ASC = True
                    End If
                    frmAssistantAnnulation_loadSelect(pFormUID)
                Else
                    ' Clearing first keeps the selection to a single row, which Validation and
                    ' Renseigne_tInfos expect.
                    SourceGrid.Rows.SelectedRows.Clear()
                    If SourceGrid.Rows.IsSelected(pEvent.Row) Then
                        SourceGrid.Rows.SelectedRows.Remove(pEvent.Row)
                    Else
                        SourceGrid.Rows.SelectedRows.Add(pEvent.Row)
                    End If

                End If
            End If

            If SourceGrid.Rows.SelectedRows.Count > 0 Then
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
            Else
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If

            ' Text is empty when nothing is selected, which hides the box below.
            CType(SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific, SAPbouiCOM.EditText).Value = Renseigne_tInfos(pFormUID)

            If CType(SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific, SAPbouiCOM.EditText).Value <> String.Empty Then
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = True
            Else
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = False
            End If

        Catch ex As Exception
            Call SBOTools.SetStatusBarMessage("LocaOne : frmAssistantAnnulation_gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 20, True)
        End Try

    End Sub

    ''' <summary>
    ''' Moves forward one pane, or on the last pane runs Validation; with one pane it always
    ''' validates.
    ''' </summary>
    Public Sub frmAssistantAnnulation_bSuivant_Click(pFormUID As String)

        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True
        If SBOforms.Item(pFormUID).PaneLevel < frmAssistantAnnulation_NbEcran Then
            SBOforms.Item(pFormUID).PaneLevel += 1
            If SBOforms.Item(pFormUID).PaneLevel = frmAssistantAnnulation_NbEcran Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If
        Else
            frmAssistantAnnulation_Validation(pFormUID)
        End If

    End Sub

    ''' <summary>
    ''' Moves back one pane and disables itself once the first pane is reached.
    ''' </summary>
    Public Sub frmAssistantAnnulation_bPrecedent_Click(pFormUID As String)

        SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
        If SBOforms.Item(pFormUID).PaneLevel > 1 Then
            SBOforms.Item(pFormUID).PaneLevel -= 1
            CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Suivant"
            If SBOforms.Item(pFormUID).PaneLevel <= 1 Then
                SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
            End If
        Else
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Appends a filter for each filled field to the base query, then groups, sorts and reloads the
    ''' grid.
    ''' </summary>
    Sub frmAssistantAnnulation_loadSelect(ByVal pFormUID As String)

        Dim oFrm As SAPbouiCOM.Form
        Dim objType As SAPbouiCOM.ComboBox
        Dim objUser As SAPbouiCOM.ComboBox
        Dim tElem As SAPbouiCOM.EditText
        Dim tIDContr As SAPbouiCOM.EditText
        Dim tDateDeb As SAPbouiCOM.EditText
        Dim tDateFin As SAPbouiCOM.EditText
        Dim strReq As String

        oFrm = SBOapp.Forms.Item(pFormUID)

        tElem = oFrm.Items.Item("tNumSerie").Specific
        tIDContr = oFrm.Items.Item("tContratId").Specific
        objType = oFrm.Items.Item("cTypeOpe").Specific
        objUser = oFrm.Items.Item("cUser").Specific
        tDateDeb = oFrm.Items.Item("tDateDeb").Specific
        tDateFin = oFrm.Items.Item("tDateFin").Specific
        strReq = frmAssistantAnnulations_Reqsql_Load
        ' An empty value or a lone "*" means no serial filter. Otherwise "*" becomes the SQL
        ' wildcard and quotes are doubled, so "AB*" gives like 'AB%'. Type 2 elements are serial
        ' numbers matched through OINS.insid.
        If Not (tElem.Value = String.Empty Or Trim(tElem.Value).Equals("*")) Then
            strReq &= " and T4.U_Type=2 and T4.U_IdElement in ( select insid from OINS where internalSN like'" & tElem.Value.Replace("*", "%").Replace("'", "''") & "')"
        End If
        If tIDContr.Value <> String.Empty Then
            ' Type 1 elements are contract ids, matched with the same wildcard and quote handling.
            strReq &= " and  T4.U_Type=1 and T4.U_IdElement like ('" & tIDContr.Value.Replace("*", "%").Replace("'", "''") & "')"
        End If
        If tDateDeb.Value <> String.Empty Then

            ' Reads the date from the DateDebut user data source rather than the edit text's
            ' display string, and formats it as yyyyMMdd for the query.
            strReq &= " and  T1.U_DateOperation >= '" & Format(CType(oFrm.DataSources.UserDataSources.Item("DateDebut").Value, Date), "yyyyMMdd") & "'"
        End If

        If tDateFin.Value <> String.Empty Then

            strReq &= " and T1.U_DateOperation  <= '" & Format(CType(oFrm.DataSources.UserDataSources.Item("DateFin").Value, Date), "yyyyMMdd") & "'"
        End If

        ' Selected is Nothing when the combo has no selection; that case and "-1" add no filter.
        If objType.Selected IsNot Nothing Then
            If objType.Selected.Value <> "-1" Then
                strReq &= " and T1.U_Type= '" & objType.Selected.Value.Replace("'", "''") & "'"
            End If
        End If

        If objUser.Selected IsNot Nothing Then
            If objUser.Selected.Value <> "-1" Then
                strReq &= " and T1.U_User = '" & objUser.Selected.Value.Replace("'", "''") & "'"
            End If
        End If

        ' The left join to element rows repeats an operation once per element; grouping on every
        ' selected column returns each operation once.
        strReq &= " Group By T1.U_IdOperation ,T1.U_Type ,T1.U_DateOperation, T1.U_HeureOperation,T1.U_USer, T1.U_poste  "

        ' Brackets are needed because the aliases contain spaces and accents. The column UID from
        ' a header click equals the alias, so it can be used here directly.
        strReq &= " order by [" & frmAssistantAnnulation_OrderBy & "] "

        If frmAssistantAnnulation_OrderBy_ASC Then
            strReq &= "ASC"
        Else
            strReq &= "DESC"
        End If

        Try
            ' Reloading the grid drops the selection, so the finish button is disabled again.
            CType(oFrm.Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(strReq)
            oFrm.Items.Item("bSuivant").Enabled = False

            Dim qSBObob As SAPbobsCOM.SBObob
            Dim qRs As SAPbobsCOM.Recordset

            qSBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
            qRs = qSBObob.GetFieldValidValues("@IXVINOR_DataAnnulation", "U_Type")
            ' Turns the Type column into a combo showing the description of each stored code.
            CType(CType(oFrm.Items.Item("gSelection").Specific, SAPbouiCOM.Grid).Columns.Item("Type"), SAPbouiCOM.GridColumn).Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox

            Do Until qRs.EoF
                CType(CType(CType(oFrm.Items.Item("gSelection").Specific, SAPbouiCOM.Grid).Columns.Item("Type"), SAPbouiCOM.ComboBoxColumn).ValidValues, SAPbouiCOM.ValidValues).Add(qRs.Fields.Item(0).Value, qRs.Fields.Item(1).Value)
                qRs.MoveNext()
            Loop

            CType(CType(oFrm.Items.Item("gSelection").Specific, SAPbouiCOM.Grid).Columns.Item("Type"), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description

            CType(oFrm.Items.Item("gSelection").Specific, SAPbouiCOM.Grid).AutoResizeColumns()
        Catch ex As Exception
            Call SBOTools.SetStatusBarMessage("LocaOne : frmAssistantAnnulation_loadSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 20, True)
        End Try

    End Sub

    ''' <summary>
    ''' Cancels the operation in the first selected row after confirmation, using the XML saved with
    ''' that operation.
    ''' </summary>
    Sub frmAssistantAnnulation_Validation(pFormUID As String)
        Try
            Dim gMatrix As SAPbouiCOM.Grid
            Dim oRs As SAPbobsCOM.Recordset
            Dim xmlAnnu As clsAnnulation = Nothing
            oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            gMatrix = CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)
            ' Column 0 is the operation number; SelectedRows.Item(0, ot_RowOrder) gives the grid
            ' row index of the first selected row.
            oRs.DoQuery("Select U_DATA_XML,U_VERSION_XML, U_Type from [@IXVINOR_DATAAnnulation] where U_IDOperation='" & gMatrix.DataTable.GetValue(0, gMatrix.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString() & "'")
            If Not oRs.EoF Then
                xmlAnnu = clsAnnulation.FromXML(oRs.Fields.Item(0).Value.ToString)
            End If
            ' When no record or XML is found, or the user answers Non, Exit Sub skips the success
            ' message and the Close below. The Finally block still runs, and the form stays open.
            If xmlAnnu IsNot Nothing Then
                If SBOapp.MessageBox("Confirmez vous l'annulation?" & vbNewLine & xmlAnnu.ToString(), 1, "Oui", "Non") = 1 Then
                    ' The free-text comment is attached before DoAnnulation so the cancellation
                    ' carries it.
                    xmlAnnu.AnnulationComment = SBOforms.Item(pFormUID).Items.Item("tComment").Specific.String
                    xmlAnnu.DoAnnulation()
                Else
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
            SBOapp.MessageBox("Annulation de l'opération effectuée avec succés.", 1, "Ok")
        Catch myex As ExceptionAnnulation
            ' ExceptionAnnulation chooses its own display: a logged message box, or just a status
            ' bar message.
            If myex.ShowInMsgBox Then
                AddLog(myex.Message, 1)
                SBOapp.MessageBox(myex.Message, 1, "Ok")
            Else
                SetStatusBarMessage(myex.Message, 5, True)
            End If
        Catch ex As Exception
            SetStatusBarMessage(ex.Message, 5, True)
        Finally
            ' Any transaction left open on success or after an exception is ended here before the
            ' form closes.
            If InTransaction() Then
                EndTransaction(1, True, 3, False, "Opération annulée")
            End If
        End Try
        ' Reached after a successful cancellation or after a caught exception, so the form closes
        ' in both cases.
        SBOforms.Item(pFormUID).Close()
    End Sub

    ''' <summary>
    ''' Builds the text for tInfos from the selected operation's element rows: contract ids (type 1)
    ''' first, then serial numbers (type 2) looked up in OINS. Returns "" when no row is selected.
    ''' </summary>
    Public Function Renseigne_tInfos(ByVal pFormUID As String) As String

        Dim gMatrix As SAPbouiCOM.Grid
        Dim SelectedRowsOPE As SAPbouiCOM.SelectedRows
        Dim IdOP As String
        Dim MyInfos As String
        Dim oRec As SAPbobsCOM.Recordset

        gMatrix = CType(SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)
        SelectedRowsOPE = gMatrix.Rows.SelectedRows
        oRec = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        If CType(gMatrix.Rows.SelectedRows, SAPbouiCOM.SelectedRows).Count = 0 Then
            Return ""
        End If

        ' Reads the operation number from column 0 of the first selected row, the same as in
        ' Validation.
        IdOP = gMatrix.DataTable.GetValue(0, SelectedRowsOPE.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))

        MyInfos = "Contrat(s) conncerné(s) : "
        oRec.DoQuery("select U_Idelement from [@IXVINOR_ElementsAnnule] where U_IdOperation='" & IdOP & "' and U_type='1'")
        While Not oRec.EoF
            MyInfos &= oRec.Fields.Item(0).Value.ToString
            oRec.MoveNext()
            ' A separator is added only when another row follows, so two contracts 12 and 15 give
            ' "12, 15" with no trailing comma.
            If Not oRec.EoF Then
                MyInfos &= ", "
            End If
        End While
        MyInfos &= vbCrLf & "Numéro(s) de série conncerné(s) : "
        oRec.DoQuery("select InternalSN from [@IXVINOR_ElementsAnnule] inner join OINS on OINS.Insid =U_Idelement " _
         & "where U_IdOperation='" & IdOP & "' and U_type='2'")
        While Not oRec.EoF
            MyInfos &= oRec.Fields.Item(0).Value.ToString
            oRec.MoveNext()
            If Not oRec.EoF Then
                MyInfos &= ", "
            End If
        End While
        Return Objets.StrClean(MyInfos)

    End Function

End Module
