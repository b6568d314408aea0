' Drives a document generation screen in the SAP Business One client. GenereDocs_Load builds the
' form from an .srf XML file under a unique UID and fills its combo boxes from recordsets.
' GenereDocs_ItemEvent routes clicks, link presses, resizes and closing to the handlers below. The
' preview and generate buttons save the settings and call Genere. The batch button loops over
' checked matrix rows, calls GenereDoc once per contract, writes each result into the row, then
' calls Impression. The module fields hold state shared across these calls: the UID counter, the
' generation flags and the per-batch collections.
Option Strict Off
Option Explicit On

Imports SAPbouiCOM
Imports SAPbobsCOM
Imports MG2S_Waiter
Imports LorriNo.SBOTools

Partial Module frmGenereDocs
    ''' <summary>
    ''' Suffix for new form UIDs, incremented on each load and never decremented here, so every open
    ''' screen gets a distinct UID.
    ''' </summary>
    Public MG2S_GenDoc_Count As Integer
    ''' <summary>
    ''' This flag and the two below are reset to False at the start of each bGenererS_Click run,
    ''' before any row is processed.
    ''' </summary>
    Public OnAGenereDesFactures As Boolean
    Public OnAGenereDesBL As Boolean
    Public OnAGenereDesBC As Boolean
    Public OnAGenereDesDocsPreEnregistres As Boolean
    ''' <summary>
    ''' These three collections are replaced by new empty instances at the start of each
    ''' bGenererS_Click run, so nothing from a previous batch stays in them.
    ''' </summary>
    Public ColSouchesFactures As ObsaTix.MG2SCollectionArrayList
    Public ColSouchesBL As ObsaTix.MG2SCollectionArrayList
    Public ColSouchesBC As ObsaTix.MG2SCollectionArrayList
    ''' <summary>
    ''' Holds the characteristic selection dialog; each press of bSelCaract replaces it with a new
    ''' instance.
    ''' </summary>
    Private WithEvents FrmSelect As LorriNo.frmSelect

    ''' <summary>
    ''' Chooses a handler by event type, then by item or column UID; unmatched items do nothing, and
    ''' pBubbleEvent is left unchanged, so the client's default handling still runs.
    ''' </summary>
    Public Sub GenereDocs_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Dim RowChecked As Boolean = True

        Select Case pEvent.EventType

            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                ChooseFromList(pFormUID, pEvent)

            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "Previsu"
                        Previsu_Click(pFormUID)
                    Case "bGenerer"
                        bGenerer_Click(pFormUID)
                    Case "bGenererS"
                        bGenererS_Click(pFormUID)
                    Case "bToutSel"
                        bToutSel_Click(pFormUID)
                    Case "bToutDes"
                        bToutDes_Click(pFormUID)
                    Case "bInvSel"
                        bInvSel_Click(pFormUID)
                    Case "bSelCaract"
                        ' Builds the dialog keyed on the "Caractéristique No" alias, listing group
                        ' codes and names from OCQG.
                        FrmSelect = New LorriNo.frmSelect(pFormUID)
                        FrmSelect.KeyColumn = "Caractéristique No"
                        FrmSelect.title = "Selection de caractéristique(s)"
                        FrmSelect.SQL_Select(True) = "select GroupCode 'Caractéristique No',GroupName 'Nom'  from OCQG "
                End Select

            Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                Select Case pEvent.ColUID
                    Case "mcDevisMod"
                        mcDevisMod_LinkPressed(pFormUID, pEvent)
                End Select

            Case SAPbouiCOM.BoEventTypes.et_CLICK
                If pEvent.ItemUID = "Matrix" Then
                    If pEvent.Row > 0 Then
                        ' Row 0 is the header, so only data rows are selected.
                        SBOforms.Item(pFormUID).Items.Item("Matrix").Specific.SelectRow(pEvent.Row, True, False)
                    End If
                End If

            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                If pEvent.ItemUID = "Matrix" Then
                    If pEvent.Row > 0 Then
                        Dim Matrix As SAPbouiCOM.Matrix
                        Dim Col As SAPbouiCOM.Column
                        Dim cbSel As SAPbouiCOM.CheckBox
                        Matrix = SBOforms.Item(pFormUID).Items.Item("Matrix").Specific
                        Col = Matrix.Columns.Item("mcGen")
                        cbSel = Col.Cells.Item(pEvent.Row).Specific

                        Matrix.SelectRow(pEvent.Row, True, False)

                        ' Xor with True flips the box, so a double click toggles the row between
                        ' checked and unchecked.
                        cbSel.Checked = cbSel.Checked Xor RowChecked


                    End If
                End If


            Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                GenereDocs_FormResize(pFormUID)

            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Saves the layout under the "LocaOne" key while the form still exists.
                FormSaveSettings("LocaOne", pFormUID, True, False)

        End Select


    End Sub
    ''' <summary>
    ''' Opens the form behind menu 2049, switches it to find mode, copies the clicked cell's text
    ''' into field "8" and presses "1" to run the search; this relies on ActiveForm being the form
    ''' just opened.
    ''' </summary>
    Public Sub mcDevisMod_LinkPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Dim oForm As SAPbouiCOM.Form
        Dim fDev As SAPbouiCOM.Form
        Dim Matrix As SAPbouiCOM.Matrix

        oForm = SBOforms.Item(pFormUID)
        SBOapp.ActivateMenuItem("2049")

        fDev = SBOforms.ActiveForm
        ' Find mode must be set first so the value written next acts as a search criterion rather
        ' than an edit.
        fDev.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
        fDev.Items.Item("8").Specific.Value = CType(CType(oForm.Items.Item("Matrix").Specific, SAPbouiCOM.Matrix).Columns.Item(pEvent.ColUID).Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value
        fDev.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)


    End Sub
    ''' <summary>
    ''' Returns the UID of the new form; on failure it reports the error and returns whatever UID
    ''' was set so far, empty if the failure came before the UID was built.
    ''' </summary>
    Public Function GenereDocs_Load(Optional ByVal pDoNotSave As Boolean = False) As String
        Dim oForm As SAPbouiCOM.Form
        Dim cbGrp As SAPbouiCOM.ComboBox
        Dim cbModCon As SAPbouiCOM.ComboBox
        Dim Xml As System.Xml.XmlDocument
        Dim oRS As SAPbobsCOM.Recordset
        Dim FormUID As String
        Xml = New System.Xml.XmlDocument
        FormUID = ""

        Try
            ' Stores the flag in the global so other handlers can see it.
            IXVINOR_GenDoc_DoNotSave = pDoNotSave
            oRS = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            ' The template names are read before the form loads; the same recordset is reused for
            ' the customer groups.
            oRS.DoQuery("SELECT TmpltName FROM OCTT")
            ' Each load takes the next counter value, so several screens can be open at once with
            ' distinct UIDs, such as IXVINOR_GenDoc0 and then IXVINOR_GenDoc1.
            FormUID = "IXVINOR_GenDoc" & MG2S_GenDoc_Count.ToString : MG2S_GenDoc_Count += 1

            Xml.Load(AppPath & "frmGenereDocs.srf")
            ' Replaces a fixed image folder prefix in the XML with AppPath, so image references
            ' point at the application folder.
            Xml.InnerXml = Xml.InnerXml.Replace("F:\Valdanor\MG2S\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
            ' The form node gets the UID computed above before loading, so each instance is
            ' created under its own UID.
            Xml.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUID

            oForm = LoadFormWithSettings("LocaOne", Xml)
            With CType(oForm.Items.Item("oPreenr").Specific, SAPbouiCOM.OptionBtn)
                ' Grouping makes oPreenr and oDefini mutually exclusive; bGenererS_Click reads
                ' oPreenr.Selected.
                .GroupWith("oDefini")

                cbModCon = CType(oForm.Items.Item("cModeleCon").Specific, SAPbouiCOM.ComboBox)

                ' "(tous)" comes first, then each template name, with the value equal to the
                ' description.
                cbModCon.ValidValues.Add("(tous)", "(tous)")
                Dim i As Integer = 1
                While Not oRS.EoF
                    cbModCon.ValidValues.Add(oRS.Fields.Item("TmpltName").Value.ToString, oRS.Fields.Item("TmpltName").Value.ToString)
                    oRS.MoveNext()
                    i += 1
                End While

                oForm.DataSources.UserDataSources.Item("CarNames").ValueEx = "(Toutes)"

                cbGrp = CType(oForm.Items.Item("cSelGrpCli").Specific, SAPbouiCOM.ComboBox)
                ' Only customer groups (GroupType 'C'); the code becomes the value and the name
                ' the description.
                oRS.DoQuery("select GroupCode 'Groupe No', GroupName  'Nom' from OCRG where GROUPtype='C' ")
                While Not oRS.EoF
                    cbGrp.ValidValues.Add(oRS.Fields.Item(0).Value.ToString, oRS.Fields.Item(1).Value.ToString)
                    oRS.MoveNext()
                End While


                Dim CombServer As SAPbouiCOM.ComboBox = CType(oForm.Items.Item("cMoteur").Specific, SAPbouiCOM.ComboBox)

                CombServer.ValidValues.Add("V1", "Moteur V1")
                CombServer.ValidValues.Add("V2", "Moteur V2")
                CombServer.ValidValues.Add("V3", "Moteur V3")
                CombServer.ValidValues.Add("V4", "Moteur V4")
                CombServer.ValidValues.Add("V5", "Moteur V5")

                ' Selects by index Count - 1; with the five entries above that is index 4, so V5
                ' is the default.
                CombServer.SelectExclusive(CombServer.ValidValues.Count - 1, SAPbouiCOM.BoSearchKey.psk_Index)

                ' The engine combo is made visible only for the user named manager; for others it
                ' keeps the visibility set in the form file.
                If SBOcomp.UserName = "manager" Then
                    oForm.Items.Item("cMoteur").Visible = True
                End If

                ' A saved layout is applied only when saving is allowed, matching the flag kept in
                ' IXVINOR_GenDoc_DoNotSave.
                If Not pDoNotSave Then
                    LoadSettings(FormUID)
                End If


                Return FormUID
            End With
        Catch ex As Exception
            ' The error is shown in the status bar with its stack trace and is not rethrown.
            StatusBarSetText("LocaOne : GenereDocs_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
        Return FormUID
    End Function
    ''' <summary>
    ''' Copies the first column of the first selected row into the user data source bound to the
    ''' edit; if the list returns no selection, nothing is changed.
    ''' </summary>
    Public Sub ChooseFromList(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Dim oCFLEvento As SAPbouiCOM.IChooseFromListEvent
        Dim oEdit As SAPbouiCOM.EditText

        Try

            oCFLEvento = pEvent
            oEdit = SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific

            If Not (oCFLEvento.SelectedObjects Is Nothing) Then
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(oEdit.DataBind.Alias).Value = oCFLEvento.SelectedObjects.GetValue(0, 0).ToString
            End If
        Catch ex As Exception
            StatusBarSetText("LocaOne : ChooseFromList : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try


    End Sub
    ''' <summary>
    ''' Saves the current criteria, then calls Genere with True as preview mode.
    ''' </summary>
    Public Sub Previsu_Click(ByVal pFormUID As String)

        SaveSettings(pFormUID)

        Genere(pFormUID, True)


    End Sub
    Public Sub bGenerer_Click(ByVal pFormUID As String)
        Try
            SaveSettings(pFormUID)

            Genere(pFormUID, False)
        Catch ex As Exception
            SetStatusBarMessage("LocaOne : bGenerer_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub
    ''' <summary>
    ''' The generate button disables itself, clears the batch state, processes each checked row in
    ''' order and finally runs Impression once.
    ''' </summary>
    Public Sub bGenererS_Click(ByVal pFormUID As String)
        Dim ixMat As Integer
        Try
            Dim Matrix As SAPbouiCOM.Matrix
            Dim RS As SAPbobsCOM.Recordset


            'On tagge les grand listes à NO pour renseigner IsBienAGenerer
            OnAGenereDesFactures = False
            OnAGenereDesBL = False
            OnAGenereDesBC = False

            ColSouchesBC = New ObsaTix.MG2SCollectionArrayList
            ColSouchesBL = New ObsaTix.MG2SCollectionArrayList
            ColSouchesFactures = New ObsaTix.MG2SCollectionArrayList

            ' The button stays disabled after the run, because this method never enables it again.
            SBOforms.Item(pFormUID).Items.Item("bGenererS").Enabled = False
            SaveSettings(pFormUID)

            Matrix = SBOforms.Item(pFormUID).Items.Item("Matrix").Specific
            RS = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)


            ' Widens the info column so the per-row results written below are readable.
            Matrix.Columns.Item("mcInfo").Width = 50
            For ixMat = 1 To Matrix.RowCount
                If CType(Matrix.Columns.Item("mcGen").Cells.Item(ixMat).Specific, SAPbouiCOM.CheckBox).Checked Then
                    ' CLng turns the contract text into a number, so "42" gives WHERE
                    ' ContractID=42; text that is not a number throws, which ends the loop, while
                    ' rows already done keep their results.
                    RS.DoQuery("SELECT * FROM OCTR LEFT JOIN [@IXVINOR_CONTRATSERVICE] ON Code=ContractID WHERE ContractID=" & CLng(CType(Matrix.Columns.Item("mcContrat").Cells.Item(ixMat).Specific, SAPbouiCOM.EditText).Value.ToString).ToString)
                    ' The row date goes through CDate, and the third argument is True when the
                    ' oPreenr option is selected.
                    CType(Matrix.Columns.Item("mcInfo").Cells.Item(ixMat).Specific, SAPbouiCOM.EditText).Value = GenereDoc(RS, CDate(CType(Matrix.Columns.Item("mcDate").Cells.Item(ixMat).Specific, SAPbouiCOM.EditText).Value.ToString), CType(SBOforms.Item(pFormUID).Items.Item("oPreenr").Specific, SAPbouiCOM.OptionBtn).Selected)

                End If
            Next


            ' Printing runs once, after every checked row has been processed.
            Impression(pFormUID)


        Catch ex As Exception
            ' Any error skips the remaining rows and the printing.
            StatusBarSetText("LocaOne : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub
    ''' <summary>
    ''' Stretches items 38 and 39 to the form width minus 20, e.g. 800 gives 780, and makes 39
    ''' taller than the matrix by 40; errors are ignored.
    ''' </summary>
    Public Sub GenereDocs_FormResize(ByVal pformUID As String)

        Try
            Dim thisFormH As SAPbouiCOM.Form
            Dim oItem As SAPbouiCOM.Item
            Dim newW As Integer
            Dim ListH As Integer

            thisFormH = SBOforms.Item(pformUID)
            newW = thisFormH.Width
            oItem = thisFormH.Items.Item("Matrix")
            ListH = oItem.Height

            SBOforms.Item(pformUID).Items.Item("38").Width = newW - 20


            SBOforms.Item(pformUID).Items.Item("39").Width = newW - 20
            SBOforms.Item(pformUID).Items.Item("39").Height = ListH + 40
        Catch ex As Exception
        End Try
    End Sub

End Module
