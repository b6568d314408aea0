' Runs a settings window in the SAP Business One client and stores its values as a single
' user-table record whose Code is "1". frmParametres_Load builds a new form instance from an .srf
' XML file and fills its combo boxes from database queries. LoadParams then binds the form's data
' source to that record, creating the record first if it is missing. frmParametres_ItemEvent
' routes clicks, choose-from-list and close events for the form. A click on item "1" calls
' SaveParams, which copies the bound data-source values back into the record. Failures are
' reported in the status bar instead of being rethrown.
Imports System.Windows.Forms
Imports System.Drawing
Imports LorriNo
Imports ObsaTix

Module frmParametres

    ''' <summary>
    ''' Appended to the form id so that each settings window opened in the session gets its own UID:
    ''' the first is "IXVINOR_FParm0", the next "IXVINOR_FParm1". No shown code resets it.
    ''' </summary>
    Public MG2S_FParm_Count As Integer

    ''' <summary>
    ''' pBubbleEvent is never set, so the client always continues its own handling after these
    ''' calls, including the default action of item "1".
    ''' </summary>
    Public Sub frmParametres_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Select Case CType(pEvent, SAPbouiCOM.ItemEvent).ItemUID
                    Case "bSelDosCon" : bSelDosCon_Click(pFormUID)
                    Case "bSelDosAv" : bSelDosAv_Click(pFormUID)
                    Case "1" : SaveParams(pFormUID)
                End Select

            ' The ItemEvent is passed to a parameter typed ChooseFromListEvent, which relies on
            ' the COM event object supporting both interfaces.
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST : frmParametre_ChooseFromList(pFormUID, pEvent)

            ' Saves the window layout under the same "LocaOne" key that frmParametres_Load reads
            ' with FormXMLLoadSettings, so the next opened window gets it back.
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE : SBOTools.FormSaveSettings("LocaOne", pFormUID, True, False)

        End Select
    End Sub

    Public Sub frmParametres_Load()
        Dim mXML As New Xml.XmlDocument()
        Dim mFormID As String

        Try
            ' The id is built before the counter is incremented, so the id number equals the
            ' number of windows opened before this one.
            mFormID = "IXVINOR_FParm" & MG2S_FParm_Count.ToString
            MG2S_FParm_Count += 1

            mXML.Load(AppPath & "frmParams.srf")
            ' Swaps the absolute image folder embedded in the form definition for AppPath, so the
            ' image references point into the application folder.
            mXML.InnerXml = mXML.InnerXml.Replace("F:\Valdanor\MG2S\ZalteRen\Dev_VB.NET\Common Library\Images\", AppPath)
            ' Overwrites the form uid in the XML so the batch action creates a new form instead of
            ' clashing with a window already open under the same uid.
            mXML.SelectSingleNode("/Application/forms/action/form/@uid").Value = mFormID
            ' Saved settings are applied to the XML before the form is created, so the window
            ' opens with its stored layout.
            SBOTools.FormXMLLoadSettings("LocaOne", mXML, True, False)

            ' The form must exist before the Load* calls below, because each of them looks up its
            ' items by pFormUID.
            SBOapp.LoadBatchActions(mXML.InnerXml)

            ' The timer starts after the form is created, so the logged duration covers only the
            ' data loading below.
            Dim mChrono1 As New clsChrono(True, True)

            LoadSouches(mFormID)
            LoadClients(mFormID)
            LoadClientGroup(mFormID)
            LoadItemsGroup(mFormID)
            LoadPayments(mFormID)
            ' Runs last; it queries the data source that supplies the saved values shown in the
            ' controls filled above.
            LoadParams(mFormID)

            '------------------------------------------------------------------
            'Retourne les résultats des temps de traitement pour optimisation
            '------------------------------------------------------------------
            SBOTools.AddLog("Chargement de la fenêtre des paramètres : " & mChrono1.ToString, 5)

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmParametres_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(20, SAPbouiCOM.BoMessageTime), True)
        End Try
    End Sub

    Public Sub frmParametre_ChooseFromList(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ChooseFromListEvent)
        Try
            ' Events that carry no item UID are ignored.
            If Not pEvent.ItemUID = "" Then
                ' Only edit fields are handled. The target column comes from the edit field's
                ' DataBind, so any bound edit field on this form works without being listed here.
                If SBOforms.Item(pFormUID).Items.Item(CType(pEvent, SAPbouiCOM.ChooseFromListEvent).ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_EDIT Then
                    Dim oCFLEvento As SAPbouiCOM.IChooseFromListEvent
                    oCFLEvento = CType(pEvent, SAPbouiCOM.ChooseFromListEvent)
                    Dim mEdit As SAPbouiCOM.EditText = CType(SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, SAPbouiCOM.EditText)

                    ' SelectedObjects is Nothing when the list is closed without a choice. In that
                    ' case the bound field keeps its value.
                    If Not pEvent.BeforeAction AndAlso Not IsNothing(oCFLEvento.SelectedObjects) Then
                        ' Writes the first column of the first selected row into row 0 of the
                        ' bound data source. If several rows were chosen, only the first one is
                        ' kept.
                        SBOforms.Item(pFormUID).DataSources.DBDataSources.Item(mEdit.DataBind.TableName).SetValue(mEdit.DataBind.Alias, 0, oCFLEvento.SelectedObjects.GetValue(0, 0).ToString)
                    End If

                End If
            End If
        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : frmAssistantMiseEnService_ChooseFromList : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(5, SAPbouiCOM.BoMessageTime), SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    Public Sub bSelDosCon_Click(ByVal pFormUID As String)
        Dim oFolder As New System.Windows.Forms.FolderBrowserDialog
        Dim FolderName As String
        Try
            ' The dialog starts at the desktop. When it is cancelled, SelectedPath is empty and
            ' the empty branch is skipped. In the shown code the chosen path is not stored
            ' anywhere.
            oFolder.RootFolder = Environment.SpecialFolder.Desktop
            oFolder.Description = "Sélection du dossier"
            oFolder.ShowDialog()
            FolderName = oFolder.SelectedPath
            If Not FolderName = String.Empty Then
            End If
            oFolder.Dispose()
        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : " & ex.Message, CType(5, SAPbouiCOM.BoMessageTime), SAPbouiCOM.BoStatusBarMessageType.smt_Success)
        End Try
    End Sub

    Public Sub bSelDosAv_Click(ByVal pFormUID As String)
        ' Unlike bSelDosCon_Click this has no Try block, so an exception from the dialog goes up
        ' to frmParametres_ItemEvent.
        Dim oFolder As New System.Windows.Forms.FolderBrowserDialog
        Dim FolderName As String
        oFolder.RootFolder = Environment.SpecialFolder.Desktop
        oFolder.Description = "Sélection du dossier"
        oFolder.ShowDialog()
        FolderName = oFolder.SelectedPath
        If Not FolderName = String.Empty Then
        End If
        oFolder.Dispose()
    End Sub

    Public Sub LoadSouches(ByVal pFormUID As String)
        Dim sSQL As String
        Try
            ' ObjectCode is the number of the enum value, so the SQL is built only from constants.
            ' Each query returns a code column and a label column for the combo box.
            sSQL = "SELECT Series, SeriesName FROM NNM1 WHERE ObjectCode=" & CInt(SAPbobsCOM.BoObjectTypes.oQuotations).ToString
            SBOTools.UI.ComboBox.LoadValidValuesByXML(pFormUID, "cSouche", sSQL, False)
            sSQL = "SELECT Series, SeriesName FROM NNM1 WHERE ObjectCode=" & CInt(SAPbobsCOM.BoObjectTypes.oDeliveryNotes).ToString
            SBOTools.UI.ComboBox.LoadValidValuesByXML(pFormUID, "cSoucheP", sSQL, False)
            sSQL = "SELECT Series, SeriesName FROM NNM1 WHERE ObjectCode=" & CInt(SAPbobsCOM.BoObjectTypes.oQuotations).ToString
            SBOTools.UI.ComboBox.LoadValidValuesByXML(pFormUID, "cSoucheE", sSQL, False)

        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(5, SAPbouiCOM.BoMessageTime), SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    Public Sub LoadClientGroup(ByVal pFormUID As String)
        Dim sSQL As String
        Try
            ' Only groups of type 'C' are offered.
            sSQL = "SELECT GroupCode, GroupName FROM OCRG WHERE GroupType='C'"
            SBOTools.UI.ComboBox.LoadValidValuesByXML(pFormUID, "cGrpFin", sSQL, False)
        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : LoadGroupClient : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(5, SAPbouiCOM.BoMessageTime), SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    Public Sub LoadItemsGroup(ByVal pFormUID As String)
        Dim sSQL As String
        Try
            sSQL = "SELECT ItmsGrpCod, ItmsGrpNam FROM OITB"
            SBOTools.UI.ComboBox.LoadValidValuesByXML(pFormUID, "cGrpDLink", sSQL, False)
        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : LoadItemsGroup : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(5, SAPbouiCOM.BoMessageTime), SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    Public Sub LoadPayments(ByVal pFormUID As String)
        Dim sSQL As String
        Try
            'mode de paiement
            sSQL = "SELECT PayMethCod, Descript FROM OPYM"
            SBOTools.UI.ComboBox.LoadValidValuesByXML(pFormUID, "cModPay", sSQL, False)


            'condition de réglement
            sSQL = "SELECT GroupNum, PymntGroup FROM OCTG"
            SBOTools.UI.ComboBox.LoadValidValuesByXML(pFormUID, "cCdtPay", sSQL, False)
        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : LoadPayment : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(5, SAPbouiCOM.BoMessageTime), SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    Public Sub LoadClients(ByVal pFormUID As String)
        Dim sSQL As String
        Try
            ' Only cards of type 'C' are listed.
            sSQL = "SELECT CardCode, CardName FROM OCRD WHERE CardType='C'"
            SBOTools.UI.ComboBox.LoadValidValuesByXML(pFormUID, "ClientInt", sSQL, False)
        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : LoadClients : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(5, SAPbouiCOM.BoMessageTime), SAPbouiCOM.BoStatusBarMessageType.smt_Error)

        End Try
    End Sub

    ''' <summary>
    ''' Saves the window's values into the single parameter row. GetByKey("1") chooses between
    ''' Update and Add; on Add, Code and Name are both set to "1" to match the key that LoadParams
    ''' queries.
    ''' </summary>
    Public Sub SaveParams(ByVal pFormUID As String)
        Try
            Dim RetCode As Integer
            Dim sMode As String
            Dim Params As SAPbobsCOM.UserTable
            Params = SBOcomp.UserTables.Item("IXVINOR_LOCAONE_PARAMS")

            Dim Form As SAPbouiCOM.DBDataSource
            Form = SBOforms.Item(pFormUID).DataSources.DBDataSources.Item("@IXVINOR_LOCAONE_PARAMS")

            If Params.GetByKey("1") Then
                sMode = "UPDATE"
            Else
                sMode = "ADD"
                Params.Code = "1"
                Params.Name = "1"
            End If

            ' Every value is read at the data source's current Offset. Each user field has the
            ' same name as its data-source column, so a new parameter needs a column with the same
            ' name on both sides and one more line here.
            Params.UserFields.Fields.Item("U_Souche").Value = Form.GetValue("U_Souche", Form.Offset)
            Params.UserFields.Fields.Item("U_SoucheP").Value = Form.GetValue("U_SoucheP", Form.Offset)
            Params.UserFields.Fields.Item("U_SoucheE").Value = Form.GetValue("U_SoucheE", Form.Offset)
            Params.UserFields.Fields.Item("U_DossCont").Value = Form.GetValue("U_DossCont", Form.Offset)
            Params.UserFields.Fields.Item("U_DossCon2").Value = Form.GetValue("U_DossCon2", Form.Offset)
            Params.UserFields.Fields.Item("U_DossAven").Value = Form.GetValue("U_DossAven", Form.Offset)
            Params.UserFields.Fields.Item("U_DossAve2").Value = Form.GetValue("U_DossAve2", Form.Offset)
            Params.UserFields.Fields.Item("U_ClientInt").Value = Form.GetValue("U_ClientInt", Form.Offset)
            Params.UserFields.Fields.Item("U_GrpFin").Value = Form.GetValue("U_GrpFin", Form.Offset)
            Params.UserFields.Fields.Item("U_ArtPen").Value = Form.GetValue("U_ArtPen", Form.Offset)
            Params.UserFields.Fields.Item("U_ArtLocP").Value = Form.GetValue("U_ArtLocP", Form.Offset)
            Params.UserFields.Fields.Item("U_GrpDelnk").Value = Form.GetValue("U_GrpDelnk", Form.Offset)
            Params.UserFields.Fields.Item("U_DfModPay").Value = Form.GetValue("U_DfModPay", Form.Offset)
            Params.UserFields.Fields.Item("U_DfCdtPay").Value = Form.GetValue("U_DfCdtPay", Form.Offset)

            If sMode = "UPDATE" Then
                RetCode = Params.Update
            Else
                RetCode = Params.Add
            End If

            ' A non-zero return shows the company's last error. Success shows no message.
            If RetCode <> 0 Then
                SBOTools.StatusBarSetText("LocaOne : " & SBOcomp.GetLastErrorDescription, CType(5, SAPbouiCOM.BoMessageTime), SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            End If

        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : " & ex.Message, CType(5, SAPbouiCOM.BoMessageTime), SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Binds the form's data source to the row whose Code is "1". If no such row exists, it inserts
    ''' an empty one first so that the form always has a record to edit and to save.
    ''' </summary>
    Public Sub LoadParams(ByVal pFormUID As String)
        Dim oCondition As SAPbouiCOM.Condition
        Dim oConditions As New SAPbouiCOM.Conditions
        Dim Params As SAPbobsCOM.UserTable

        Try
            Dim Form As SAPbouiCOM.Form = SBOapp.Forms.Item(pFormUID)

            If Not SBOTools.DBSourceExists(pFormUID, "@IXVINOR_LOCAONE_PARAMS") Then
                ' This is called only when the form has no data source for the parameter table.
                frmContratDeService.ContratDeService_Load(pFormUID)
            End If


            ' A single bracketed condition, Code = "1", limits the query to the one parameter row.
            oCondition = oConditions.Add
            With oCondition
                .BracketOpenNum = 1
                .Alias = "Code" : .Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL : .CondVal = "1"
                .BracketCloseNum = 1
            End With
            Form.DataSources.DBDataSources.Item("@IXVINOR_LOCAONE_PARAMS").Query(oConditions)

            ' When the table has no row yet, one is added with Code and Name "1" and the query is
            ' run again. If Add fails, the error is shown, the second query still runs, and Size
            ' stays 0.
            If Form.DataSources.DBDataSources.Item("@IXVINOR_LOCAONE_PARAMS").Size = 0 Then
                Params = SBOcomp.UserTables.Item("IXVINOR_LOCAONE_PARAMS")
                Params.Code = "1"
                Params.Name = "1"
                If Params.Add() <> 0 Then
                    SBOTools.StatusBarSetText("LocaOne : " & SBOcomp.GetLastErrorDescription, CType(5, SAPbouiCOM.BoMessageTime), SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                End If
                Form.DataSources.DBDataSources.Item("@IXVINOR_LOCAONE_PARAMS").Query(oConditions)
            End If

        Catch ex As Exception
            ' Any exception raised here is reported in the status bar, and the window stays open
            ' with whatever has already loaded.
            SBOTools.StatusBarSetText("LocaOne : " & ex.Message, CType(5, SAPbouiCOM.BoMessageTime), SAPbouiCOM.BoStatusBarMessageType.smt_Success)
        End Try
    End Sub

End Module
