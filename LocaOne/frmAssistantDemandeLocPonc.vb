' Runs a one-screen wizard in the SAP Business One client that creates, updates or cancels a
' one-off rental request, which is stored as a service contract. The load routine builds a
' uniquely named form from an XML definition, filters its lookups and fills the contract-template
' combo. The event dispatcher then sends button presses, lookups, focus changes and combo picks to
' the handlers below. Choosing an existing contract number copies that contract onto the form and
' puts the wizard in update mode, while confirming runs the field checks and the validation
' routine, which adds or reloads the contract inside a transaction, rewrites it and can start
' document generation. The module-level fields are shared by every open copy of the form.
Imports LorriNo.SBOTools
Imports ObsaTix.Objets

Module frmAssistantDemandeLocPonc

    ''' <summary>
    ''' Incremented on every load and appended to the form type, so each wizard opened gets its own
    ''' form UID: the first is IXVINOR_FAsDLo0, the next IXVINOR_FAsDLo1. Nothing here resets it.
    ''' </summary>
    Public MG2S_FAsDLoc_Count As Integer

    ''' <summary>
    ''' Number of panes in the wizard. With a value of 1, any pane level of 1 or more makes the Next
    ''' button go straight to confirmation and validation instead of moving to another pane.
    ''' </summary>
    Private Const frmAssistantDemandeLocPonc_NbEcran As Integer = 1
    Public frmAssistantDemandeLocPonc_Key As String
    ''' <summary>
    ''' Customer code of the request being edited. It is set by the customer lookup or from a loaded
    ''' contract, and cleared by the New button.
    ''' </summary>
    Public frmAssistantDemandeLocPonc_CardCode As String

    Public frmAssistantDemandeLocPonc_ReqSql As String
    Public frmAssistantDemandeLocPonc_ReqSql_OrderBy As String = ""

    Private frmAssistantDemandeLocPonc_EnCoursSelectModele As Boolean = False

    ''' <summary>
    ''' Each entry is "itemUID:label". The check routine splits each entry at its first colon, uses
    ''' the first letter of the UID to choose the control type, and returns the label of the first
    ''' empty field.
    ''' </summary>
    Private frmAssistantDemandeLocPonc_Champs_Obligatoires() As String = _
        {"tDateDeb:Date de Début", "tDateFIN:Date de fin", "cModeleCon:Modèle de contrat", "tNom:Nom de chantier", "tTypeMat:Type de matériel demandé"}

    ''' <summary>
    ''' While True, the address lookup does not post its "invalid site name" status message. The New
    ''' button sets it during its reset, because the reset empties the site name and then runs the
    ''' lookup. Because the field is module-level, it is shared by all open forms.
    ''' </summary>
    Private frmAssistantDemandeLocPonc_IgnoreErreurChantier As Boolean = False


    ''' <summary>
    ''' Sends each item event to its handler by event type and item UID. No BeforeAction test is
    ''' made here, so any filtering by event phase must happen in the caller or in the handlers.
    ''' pBubbleEvent is never changed.
    ''' </summary>
    Sub frmAssistantDemandeLocPonc_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                frmAssistantDemandeLocPonc_ChooseFromList(pFormUID, pEvent)
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "bCreerCh"
                        frmAssistantDemandeLocPonc_bCreer_Click(pFormUID)
                    Case "bSuivant"
                        frmAssistantDemandeLocPonc_bSuivant_Click(pFormUID)
                    Case "bDelete"
                        frmAssistantDemandeLocPonc_bDelete_Click(pFormUID)
                    Case "bNew"
                        frmAssistantDemandeLocPonc_bNew_Click(pFormUID)
                    Case "bPrecedent"
                        frmAssistantDemandeLocPonc_bPrecedent_Click(pFormUID)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                Select Case pEvent.ItemUID
                    Case "tNom"
                        ' Leaving the site-name field looks up the site by customer and typed
                        ' name. A match fills the address fields; no match clears them.
                        frmAssistantDemandeLocPonc_RenseigneAdresse(Nothing, pFormUID)
                    Case "tDateDeb"
                        ' Leaving the start date recalculates the end date from the selected
                        ' template's duration. That routine shows a message and stops if the start
                        ' date is empty.
                        frmAssistantDemandeLocPonc_cModeleCon_ComboSelect(pFormUID)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_FORM_ACTIVATE
                ' When the form is reactivated with focus on the request-number field and a
                ' request already loaded, focus moves to the customer field and the number field
                ' is locked, so the loaded contract cannot be swapped by typing. The New button
                ' unlocks it again.
                If SBOforms.Item(pFormUID).ActiveItem = "tDemandNum" Then
                    If SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DemandeNum").ValueEx <> "" Then
                        SBOforms.Item(pFormUID).ActiveItem = "tCardCode"
                        SBOforms.Item(pFormUID).Items.Item("tDemandNum").Enabled = False
                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Select Case pEvent.ItemUID
                    Case "cModeleCon"
                        frmAssistantDemandeLocPonc_cModeleCon_ComboSelect(pFormUID)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                FormSaveSettings("LocaOne", pFormUID, True, False)
        End Select


    End Sub

    ''' <summary>
    ''' Opens a new copy of the wizard. It refuses to start when the delink item group parameter is
    ''' 0; otherwise it loads the form XML under a fresh UID, sets lookup filters, fills the
    ''' template combo and puts the controls in their initial state.
    ''' </summary>
    Sub frmAssistantDemandeLocPonc_Load()
        Dim XmlDoc As New Xml.XmlDocument
        Dim sFormType As String
        Dim SBOForm As SAPbouiCOM.Form
        Dim oCond As SAPbouiCOM.Condition
        Dim oConds As SAPbouiCOM.Conditions

        Try
            ' Positions the parameter user table on record key "1" so its fields can be read
            ' below.
            SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").GetByKey("1")
            If SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_GrpDelnk").Value = 0 Then
                SBOapp.MessageBox("Le paramètre obligatoire ""Groupe utilisé pour delink"" n'est pas renseigné. Exécution de l'assistant impossible.")
                Exit Sub
            End If
            ' Keeps the group in oItemGroupsDeLink. Validation later assigns it as the ItemGroup
            ' of every contract line.
            oItemGroupsDeLink = CInt(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_GrpDelnk").Value)
            sFormType = "IXVINOR_FAsDLo" & MG2S_FAsDLoc_Count.ToString
            MG2S_FAsDLoc_Count += 1
            XmlDoc.Load(AppPath & "frmAssDLoc.srf")
            ' Swaps the hard-coded image folder in the XML for AppPath, so image references point
            ' at the installed application folder.
            XmlDoc.InnerXml = XmlDoc.InnerXml.Replace("F:\Valdanor\MG2S\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
            ' Gives the form the generated UID, so SBOforms.Item(sFormType) finds it once the
            ' batch is loaded.
            XmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = sFormType
            FormXMLLoadSettings("LocaOne", XmlDoc, True, False)
            SBOapp.LoadBatchActions(XmlDoc.InnerXml)
            SBOForm = SBOforms.Item(sFormType)
            ' The conditions below make the filter ((U_TypeLoc = 'C' OR U_TypeLoc = 'P') AND
            ' (Status = 'D')). The first condition opens two brackets, the second closes one, and
            ' the third opens one and closes two, so the OR is grouped before the AND.
            oConds = SBOapp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_Conditions)
            oCond = oConds.Add()
            oCond.BracketOpenNum = 2
            oCond.Alias = "U_TypeLoc"
            oCond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCond.CondVal = "C"
            oCond.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR
            oCond = oConds.Add()
            oCond.Alias = "U_TypeLoc"
            oCond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCond.CondVal = "P"
            oCond.BracketCloseNum = 1
            oCond.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND
            oCond = oConds.Add()
            oCond.BracketOpenNum = 1
            oCond.Alias = "Status"
            oCond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCond.CondVal = "D"
            oCond.BracketCloseNum = 2
            SBOForm.ChooseFromLists.Item("CFL_CTR").SetConditions(oConds)

            ' The article lookup only lists items whose ManSerNum is 'Y'.
            oConds = SBOapp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_Conditions)
            oCond = oConds.Add()
            oCond.Alias = "ManSerNum"
            oCond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCond.CondVal = "Y"
            SBOForm.ChooseFromLists.Item("CFLArticle").SetConditions(oConds)

            ' Sets the start-date source to today as an eight-digit day-month-year string.
            SBOForm.DataSources.UserDataSources.Item("DateMES").Value = Format(Now(), "ddMMyyyy")
            ' The form UID is passed as sFormType; this works because the two were made equal
            ' above.
            frmAssistantDemandeLocPonc_LoadModeles(sFormType)

            ' Previous starts disabled because there is only one pane. The address fields are
            ' read-only because the site lookup fills them.
            SBOForm.Items.Item("bPrecedent").Enabled = False
            SBOForm.Items.Item("tAdr1").Enabled = False
            SBOForm.Items.Item("tAdr2").Enabled = False
            SBOForm.Items.Item("tAdr3").Enabled = False
            SBOForm.Items.Item("tCP").Enabled = False
            SBOForm.Items.Item("tVille").Enabled = False
            ' With a single pane, the Next button is labelled as the finishing step from the
            ' start.
            DirectCast(SBOForm.Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"


        Catch ex As Exception
            ' Any failure is only reported on the status bar, so the form may stay open in a
            ' partly prepared state.
            SetStatusBarMessage("LocaOne : frmAssistantDemandeLocPonc_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub


    ''' <summary>
    ''' With one pane, this nearly always goes to the Else branch. The confirmation text depends on
    ''' whether a request number is loaded: empty means a new request, non-empty means an update.
    ''' </summary>
    Sub frmAssistantDemandeLocPonc_bSuivant_Click(ByVal pFormUID As String)
        Dim iRes As Integer
        Dim msg As String
        If SBOforms.Item(pFormUID).PaneLevel < frmAssistantDemandeLocPonc_NbEcran Then
            'Page suivante d abord
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True
            ' Advances one pane. The caption changes only when the last pane is reached.
            SBOforms.Item(pFormUID).PaneLevel += 1

            If SBOforms.Item(pFormUID).PaneLevel = frmAssistantDemandeLocPonc_NbEcran Then
                DirectCast(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If
        Else

            If SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DemandeNum").ValueEx = "" Then
                msg = "Confirmez-vous la création demande de location ponctuelle ?"
            Else
                msg = "Confirmez-vous la mise à jour de la demande de location ponctuelle ?"
            End If
            ' MessageBox returns 1 for its first button, "Oui", and only that answer runs
            ' validation.
            iRes = SBOapp.MessageBox(msg, 1, "Oui", "Non")
            If iRes = 1 Then
                'Validation
                frmAssistantDemandeLocPonc_Validation(pFormUID)

            End If

        End If
    End Sub


    ''' <summary>
    ''' Passes this form's UID and the chosen customer code to the site form's loader. Without a
    ''' customer it only shows a message.
    ''' </summary>
    Sub frmAssistantDemandeLocPonc_bCreer_Click(ByVal pFormUID As String)
        Try
            Dim oRSOcrd As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            If Not String.IsNullOrEmpty(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Client").ValueEx) Then
                frmChantiers.frmChantiers_Load(pFormUID, SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Client").ValueEx)
            Else
                SBOapp.MessageBox("Veuillez d'abord sélectionner un client")
            End If

        Catch ex As Exception
            StatusBarSetText("LocaOne : frmAssistantDemandeLocPonc_bCreer_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Goes back one pane, restores the "Suivant" caption, and disables Previous once pane 1 is
    ''' reached, or at once if already there.
    ''' </summary>
    Sub frmAssistantDemandeLocPonc_bPrecedent_Click(ByVal pFormUID As String)

        If SBOforms.Item(pFormUID).PaneLevel > 1 Then

            'Page Precedente d abord
            SBOforms.Item(pFormUID).PaneLevel -= 1
            DirectCast(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Suivant"
            If SBOforms.Item(pFormUID).PaneLevel <= 1 Then
                SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
            End If
        Else
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Cancels the loaded request without deleting it. Inside a transaction the contract is locked,
    ''' its termination date is set to its end date, the change is recorded in a clsAnnulDemandeLP
    ''' marked as deleted, the form is reset and the transaction is committed. Any failure rolls
    ''' back.
    ''' </summary>
    Sub frmAssistantDemandeLocPonc_bDelete_Click(ByVal pFormUID As String)
        Dim strDemandeNum As String
        Dim oAnnul As New clsAnnulDemandeLP
        Dim oService As SAPbobsCOM.ServiceContracts

        Try
            strDemandeNum = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DemandeNum").ValueEx
            ' Answer 2 is the "Non" button, which stops here before any transaction starts.
            If SBOapp.MessageBox("Confirmer vous la suppression de la demande de location n°" & strDemandeNum & "?", 1, "Oui", "Non") = 2 Then Exit Sub

            StartTransaction()
            oAnnul.ContractID = strDemandeNum
            oService = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            ' CInt throws on an empty or non-numeric number. Since the transaction has already
            ' started, the catch block rolls it back.
            If oService.GetByKey(CInt(strDemandeNum)) Then
                oAnnul.isNewContractID = False
                oAnnul.deleted = True
                oAnnul.AddElements(strDemandeNum, clsAnnulation.enTypeElement.ContratDeService)
                ' The contract is kept but locked, with its termination date equal to its end
                ' date.
                oService.Status = SAPbobsCOM.BoSvcContractStatus.bsc_Locked
                oService.TerminationDate = oService.EndDate
                If oService.Update <> 0 Then
                    StatusBarSetText("LocaOne : frmAssistantDemandeLocPonc_bDelete_Click : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Else

                    ' The cancellation record is saved and the form reset before the commit, so
                    ' both happen while the transaction is still open.
                    oAnnul.Save()
                    frmAssistantDemandeLocPonc_bNew_Click(pFormUID)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
                End If
            Else
                StatusBarSetText("LocaOne : frmAssistantDemandeLocPonc_bDelete_Click : Impossible d'accéder a la demande de location", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
        Catch ex As Exception
            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            StatusBarSetText("LocaOne : frmAssistantDemandeLocPonc_bDelete_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the wizard to an empty "new request" state. It clears the user data sources, moves
    ''' the Delete and New buttons to pane 2 (which this one-pane form never shows), unlocks the
    ''' number and template fields and puts focus on the request number.
    ''' </summary>
    Sub frmAssistantDemandeLocPonc_bNew_Click(ByVal pFormUID As String)
        ' Suppresses the site warning that the address refresh below would otherwise post for the
        ' now empty site name.
        frmAssistantDemandeLocPonc_IgnoreErreurChantier = True

        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ModeleCon").Value = ""
        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DemandeNum").Value = ""
        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateMES").Value = ""
        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateFIN").Value = ""
        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Client").Value = ""
        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("NomClient").Value = ""
        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Nom").Value = ""
        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeMat").Value = ""
        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Remarques").Value = ""
        SBOforms.Item(pFormUID).Items.Item("bDelete").ToPane = 2
        SBOforms.Item(pFormUID).Items.Item("bNew").ToPane = 2
        SBOforms.Item(pFormUID).Items.Item("bDelete").FromPane = 2
        SBOforms.Item(pFormUID).Items.Item("bNew").FromPane = 2
        frmAssistantDemandeLocPonc_CardCode = ""
        ' With no site code, the lookup uses the cleared customer and name. It normally finds no
        ' row, so the address fields are emptied too.
        frmAssistantDemandeLocPonc_RenseigneAdresse(Nothing, pFormUID)
        SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific.caption = "Terminer"

        SBOforms.Item(pFormUID).Items.Item("tDemandNum").Enabled = True
        SBOforms.Item(pFormUID).ActiveItem = "tDemandNum"
        SBOforms.Item(pFormUID).Items.Item("cModeleCon").Enabled = True
        frmAssistantDemandeLocPonc_IgnoreErreurChantier = False
    End Sub

    ''' <summary>
    ''' Handles lookups on edit fields. Only the first selected row is used. For the customer field
    ''' it stores code and name; for any other edit field it treats the pick as a contract number,
    ''' reads that contract from OCTR and loads it onto the form in update mode.
    ''' </summary>
    Sub frmAssistantDemandeLocPonc_ChooseFromList(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Try
            ' Events with no item UID are ignored.
            If pEvent.ItemUID <> "" Then
                If SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_EDIT Then

                    Dim oCFLEvento As SAPbouiCOM.IChooseFromListEvent
                    ' The item event object also implements IChooseFromListEvent, which gives
                    ' access to the selected rows.
                    oCFLEvento = pEvent

                    Dim oEditText As SAPbouiCOM.EditText
                    Dim oRSOcrd As SAPbobsCOM.Recordset
                    Dim Remarques, sDMDMat As String

                    oEditText = SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific

                    ' SelectedObjects is Nothing when the lookup is cancelled. In that case the
                    ' site-creation button is disabled for the customer and number fields.
                    If oCFLEvento.SelectedObjects IsNot Nothing Then

                        If pEvent.ItemUID = "tCardCode" Then
                            SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = True
                            ' Column 0 of row 0 is the code and column 1 the name. The code is
                            ' written to the data source bound to the edit, not to the edit's
                            ' text.
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(oEditText.DataBind.Alias).Value = oCFLEvento.SelectedObjects.GetValue(0, 0).ToString
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("NomClient").Value = oCFLEvento.SelectedObjects.GetValue(1, 0).ToString
                            frmAssistantDemandeLocPonc_CardCode = oCFLEvento.SelectedObjects.GetValue(0, 0).ToString
                            ShowContratsConditionsSpecifics(frmAssistantDemandeLocPonc_CardCode)
                        Else

                            oRSOcrd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                            ' The fields below are read by position in this column list: 0
                            ' Remarks2, 1 cstmrCode, 2 CntrcTmplt, 3 StartDate, 4 EndDate, 5
                            ' cstmrName. The two user fields are read by name.
                            oRSOcrd.DoQuery("Select Remarks2, cstmrCode, CntrcTmplt, StartDate, EndDate,cstmrName, U_IXVINOR_DMDMAT, U_IXVINOR_DMDREM from OCTR where ContractID='" & StrClean(oCFLEvento.SelectedObjects.GetValue(0, 0).ToString) & "'")
                            If Not oRSOcrd.EoF Then
                                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(oEditText.DataBind.Alias).Value = oCFLEvento.SelectedObjects.GetValue(0, 0).ToString
                                Remarques = oRSOcrd.Fields.Item(0).Value.ToString

                                sDMDMat = ""
                                ' The site name is the text two characters after the first colon.
                                ' For "Chantier : Site A" the colon is at index 9, so the result
                                ' starts at 11 and is "Site A". Math.Min keeps a colon in the last
                                ' position from running past the end: "A:" gives an empty string.
                                ' A colon at index 0 is ignored because the test is > 0.
                                If Remarques.IndexOf(":") > 0 Then
                                    sDMDMat = Remarques.Substring(Math.Min(Remarques.IndexOf(":") + 2, Remarques.Length))
                                End If

                                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ModeleCon").Value = oRSOcrd.Fields.Item(2).Value.ToString
                                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateMES").Value = oRSOcrd.Fields.Item(3).Value
                                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateFIN").Value = oRSOcrd.Fields.Item(4).Value
                                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Client").Value = oRSOcrd.Fields.Item(1).Value
                                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("NomClient").Value = oRSOcrd.Fields.Item(5).Value
                                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Nom").Value = sDMDMat
                                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeMat").Value = oRSOcrd.Fields.Item("U_IXVINOR_DMDMAT").Value
                                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Remarques").Value = oRSOcrd.Fields.Item("U_IXVINOR_DMDREM").Value
                                ' ToPane and FromPane are moved to 1 so the Delete and New buttons
                                ' appear on the visible pane while a contract is loaded.
                                SBOforms.Item(pFormUID).Items.Item("bDelete").ToPane = 1
                                SBOforms.Item(pFormUID).Items.Item("bNew").ToPane = 1
                                SBOforms.Item(pFormUID).Items.Item("bDelete").FromPane = 1
                                SBOforms.Item(pFormUID).Items.Item("bNew").FromPane = 1

                                ' The template is locked in update mode. The update path still
                                ' writes the combo's value back to the contract.
                                SBOforms.Item(pFormUID).Items.Item("cModeleCon").Enabled = False
                                ' The contract's customer replaces any previously chosen customer,
                                ' so the address lookup below searches under that customer.
                                frmAssistantDemandeLocPonc_CardCode = oRSOcrd.Fields.Item(1).Value

                                frmAssistantDemandeLocPonc_RenseigneAdresse(Nothing, pFormUID)
                                ' Only the caption changes. The Next button still runs the same
                                ' confirmation, which now asks about an update because DemandeNum
                                ' is filled.
                                SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific.caption = "Mettre à jour"
                                SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = True
                            End If
                        End If
                    ElseIf pEvent.ItemUID = "tCardCode" Or pEvent.ItemUID = "tDemandNum" Then
                        SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = False
                    End If

                End If
            End If
        Catch ex As Exception
            StatusBarSetText("LocaOne : frmAssistantDemandeLocPonc_ChooseFromList : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try

    End Sub


    ''' <summary>
    ''' Sets the end date to start date plus the template's Duration in months, minus one day. For
    ''' example, a start on the 1st with Duration 12 gives the 1st of the thirteenth month, minus
    ''' one day, which is the last day of the twelfth month.
    ''' </summary>
    Sub frmAssistantDemandeLocPonc_cModeleCon_ComboSelect(ByVal pFormUID As String)
        Dim oRS As SAPbobsCOM.Recordset
        Dim oCombo As SAPbouiCOM.ComboBox
        Dim DateMES As Date

        ' The start-date field must be filled before any calculation.
        If GetValEditText(pFormUID, "tDateDeb") = "" Then
            SBOapp.MessageBox("Veuillez renseigner une valeur dans le champ 'Date de Debut de contrat'")
            Exit Sub
        End If

        Try
            oCombo = SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific
            oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' If no template is selected yet, Selected is Nothing and the resulting exception ends
            ' in the catch block's status message. This happens, for example, when leaving the
            ' start date first.
            oRS.DoQuery("SELECT Duration, U_TypeLoc FROM OCTT WHERE TmpltName='" & StrClean(oCombo.Selected.Value) & "'")
            If Not oRS.EoF Then
                DateMES = CDate(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateMES").Value)

                ' DateAdd by months clamps to the last day of a shorter month before the one-day
                ' subtraction.
                DateMES = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, CInt(oRS.Fields.Item("Duration").Value), DateMES))
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateFIN").Value = Format(DateMES, "ddMMyyyy")

            End If

        Catch ex As Exception
            StatusBarSetText("LocaOne : frmAssistantMiseEnService_cModeleCon_ComboSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub


    ''' <summary>
    ''' Rebuilds the template combo from non-deleted templates of type C or P, the same types the
    ''' contract lookup allows. Value and description are both the template name, so the selected
    ''' value can be used directly in the OCTT query and in the ModeleCon source.
    ''' </summary>
    Sub frmAssistantDemandeLocPonc_LoadModeles(ByVal pFormUID As String)

        'Chargement du combo sur l'assistant
        Dim oCombo As SAPbouiCOM.ComboBox
        Dim strQuery As String
        Dim oRS As SAPbobsCOM.Recordset

        Try
            strQuery = "SELECT TmpltName " & _
            "FROM OCTT WHERE Deleted='N' and (U_TypeLoc='C' or U_TypeLoc='P')"

            oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRS.DoQuery(strQuery)

            oCombo = SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific

            ' Existing entries are removed one by one at index 0 until none remain, so reloading
            ' never adds duplicates.
            Do While oCombo.ValidValues.Count > 0
                oCombo.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
            Loop

            Do While Not oRS.EoF
                oCombo.ValidValues.Add(oRS.Fields.Item("TmpltName").Value.ToString, oRS.Fields.Item("TmpltName").Value.ToString)
                oRS.MoveNext()
            Loop

        Catch ex As Exception
            StatusBarSetText("LocaOne : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the site name and address sources from the site user table. With a site code it
    ''' searches by code; otherwise it searches by the current customer and the text typed in tNom.
    ''' When nothing matches, code mode keeps the previous values while name mode clears them. Both
    ''' modes warn unless the ignore flag is set.
    ''' </summary>
    Public Sub frmAssistantDemandeLocPonc_RenseigneAdresse(ByVal NumDevis As String, ByVal pformUID As String, Optional ByVal codeChantier As String = Nothing)
        Dim strAdresseClient As String = ""
        Dim strVilleClient As String = ""
        Dim oRSChant As SAPbobsCOM.Recordset

        Try

            oRSChant = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            If codeChantier IsNot Nothing Then

                ' User tables are queried under their @-prefixed name, in brackets.
                oRSChant.DoQuery("select * from [@IXVINOR_Chantiers] where [code]='" & StrClean(codeChantier) & "'")
                If Not oRSChant.EoF Then
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = oRSChant.Fields.Item("U_Nom").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = oRSChant.Fields.Item("U_Adr1").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = oRSChant.Fields.Item("U_Adr2").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = oRSChant.Fields.Item("U_Adr3").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = oRSChant.Fields.Item("U_CP").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = oRSChant.Fields.Item("U_Ville").Value
                Else
                    If Not frmAssistantDemandeLocPonc_IgnoreErreurChantier Then
                        SetStatusBarMessage("LocaOne : frmAssistantDemandeLocPonc_RenseigneAdresse : Nom de chantier non valide", SAPbouiCOM.BoMessageTime.bmt_Long, True)
                    End If
                End If
            Else
                ' Reads the edit's live text rather than the Nom data source, so on lost focus it
                ' sees what the user just typed.
                oRSChant.DoQuery("Select * from [@IXVINOR_Chantiers] where U_codecli='" & StrClean(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Client").ValueEx) & "' and U_Nom = '" & StrClean(DirectCast(SBOforms.Item(pformUID).Items.Item("tNom").Specific, SAPbouiCOM.EditText).Value.ToString) & "'")
                If Not oRSChant.EoF Then
                    ' Writes the stored U_Nom back into Nom, replacing the typed name with the
                    ' value held in the table.
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = oRSChant.Fields.Item("U_Nom").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = oRSChant.Fields.Item("U_Adr1").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = oRSChant.Fields.Item("U_Adr2").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = oRSChant.Fields.Item("U_Adr3").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = oRSChant.Fields.Item("U_CP").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = oRSChant.Fields.Item("U_Ville").Value
                Else
                    ' Nom is cleared too, so an unknown site name is erased from the field.
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = ""
                    If Not frmAssistantDemandeLocPonc_IgnoreErreurChantier Then
                        SetStatusBarMessage("LocaOne : frmAssistantDemandeLocPonc_RenseigneAdresse : Nom de chantier non valide", SAPbouiCOM.BoMessageTime.bmt_Long, True)
                    End If
                End If
            End If
        Catch ex As Exception
            SetStatusBarMessage("LocaOne : frmAssistantDemandeLocPonc_RenseigneAdresse : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        Finally
            ' The recordset COM object is released in every case. The Nothing test covers a
            ' failure before it was created.
            If oRSChant IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(oRSChant)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the label of the first required field left empty, in array order, or an empty string
    ''' when all are filled. For "tDateDeb:Date de Début" the item is tDateDeb and the returned
    ''' label is "Date de Début".
    ''' </summary>
    Function frmAssistantDemandeLocPonc_CheckSaisie(ByVal pformUid As String) As String
        Dim i As Integer = 0
        Dim field, tinfoOblig As String
        Dim oItem As SAPbouiCOM.Item

        For Each tinfoOblig In frmAssistantDemandeLocPonc_Champs_Obligatoires
            field = tinfoOblig.Substring(0, tinfoOblig.IndexOf(":"))
            oItem = SBOforms.Item(pformUid).Items.Item(field)
            ' A "t" prefix means an edit field, which counts as empty when its trimmed text is
            ' empty. A "c" prefix means a combo, which counts as empty when nothing is selected.
            ' Other prefixes are not checked.
            Select Case field.Substring(0, 1).ToLower
                Case "t"
                    If DirectCast(oItem.Specific, SAPbouiCOM.EditText).Value.Trim = "" Then Return tinfoOblig.Substring(tinfoOblig.IndexOf(":") + 1)
                Case "c"
                    If DirectCast(oItem.Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then Return tinfoOblig.Substring(tinfoOblig.IndexOf(":") + 1)
                    If field.Equals("cSouche") Then
                        If DirectCast(oItem.Specific, SAPbouiCOM.ComboBox).Selected Is Nothing OrElse DirectCast(oItem.Specific, SAPbouiCOM.ComboBox).Selected.Value = 0 Then Return tinfoOblig.Substring(tinfoOblig.IndexOf(":") + 1)
                    End If
            End Select
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Saves the request as a rental service contract. After the field check it requires the
    ''' placeholder serial record, then opens a transaction. A new request is first added with a
    ''' placeholder line; an existing one is reloaded, its old values are recorded and it is updated
    ''' with the placeholder line and the new dates. Both paths then write the final header values,
    ''' save the cancellation record, update the contract, clear the line via SQL, commit, and
    ''' optionally launch document generation.
    ''' </summary>
    Sub frmAssistantDemandeLocPonc_Validation(ByVal pFormUID As String)
        Dim oService As SAPbobsCOM.ServiceContracts
        Dim account As String
        Dim oAnnul As New clsAnnulDemandeLP
        Dim oRS As SAPbobsCOM.Recordset
        Dim i, k, l As Integer

        Try
            AddLog("frmAssistantDemandeLocPonc_Validation : Début", 3)
            'Test de la saisie des champs obligatoires
            AddLog("frmAssistantDemandeLocPonc_Validation : Vérification de la saisie", 4)
            account = frmAssistantDemandeLocPonc_CheckSaisie(pFormUID)
            If account <> "" Then
                ' "(Err)" is removed from the label before it is shown.
                SBOapp.MessageBox("Veuillez renseigner une information correcte dans le champ " & account.Replace("(Err)", ""))
                AddLog("frmAssistantDemandeLocPonc_Validation : Erreur : les champs ne sont pas correctement renseignés", 4)
                Exit Sub
            End If

            oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oService = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            'Récupération des informations saisies par l utilisateur
            AddLog("Demande de location ponctuelle : début ", 0)
            ' The placeholder serial must exist. Its Customer column is used as the contract
            ' customer until the real customer is written in the final step.
            oRS.DoQuery("select * from OINS where InternalSN='NE PAS UTILISER'")
            If oRS.EoF Then
                SetStatusBarMessage("LocaOne : frmAssistantDemandeLocPonc_Validation : Impossible de créer le nouveau contrat : Numéro de série 'NE PAS UTILISER' introuvable.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Exit Sub
            End If
            ' The transaction starts only after both checks, so the early exits above have nothing
            ' to roll back.
            StartTransaction()

            i = 0
            If SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DemandeNum").ValueEx = "" Then
                oService.Lines.ItemCode = "ZTRFLOCA1"
                oService.Lines.InternalSerialNum = "NE PAS UTILISER"

                oService.CustomerCode = oRS.Fields.Item("Customer").Value.ToString
                oService.ContractTemplate = GetValDataSource(pFormUID, "ModeleCon", True)
                oAnnul.Client = oService.CustomerCode
                ' A new contract is added with only the placeholder item and serial on its line
                ' and the chosen template. Dates and other details are set in the final update.
                i = oService.Add()

                ' AndAlso means the new key is read back only after a successful Add. Reloading
                ' puts the object in update mode for the second pass.
                If i = 0 AndAlso oService.GetByKey(SBOcomp.GetNewObjectKey) Then
                    oAnnul.isNewContractID = True

                    AddLog("Demande de location ponctuelle : Création du contrat Ok => mise à jour ", 0)
                    i = 0
                Else
                    SetStatusBarMessage("LocaOne : frmAssistantDemandeLocPonc_Validation : Impossible de retrouver le contrat que l'on vient de créer: " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Exit Sub
                End If

            ElseIf oService.GetByKey(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DemandeNum").ValueEx) Then

                oAnnul.isNewContractID = False
                ' The contract's previous values are kept in a Hashtable on oAnnul before anything
                ' is changed.
                oAnnul.AncienneInfos = New Hashtable
                oAnnul.AncienneInfos.Add("StartDate", oService.StartDate)
                oAnnul.AncienneInfos.Add("ContractTemplate", oService.ContractTemplate)
                oAnnul.AncienneInfos.Add("EndDate", oService.EndDate)
                oAnnul.AncienneInfos.Add("CustomerCode", oService.CustomerCode)
                oAnnul.AncienneInfos.Add("Remarks", oService.Remarks)

                oService.ContractTemplate = GetValDataSource(pFormUID, "ModeleCon", True)
                oService.Lines.ItemCode = "ZTRFLOCA1"
                oService.Lines.InternalSerialNum = "NE PAS UTILISER"
                oService.CustomerCode = oRS.Fields.Item("Customer").Value.ToString

                oService.StartDate = DStr2Date(GetValEditText(pFormUID, "tDateDeb"))
                oService.EndDate = DStr2Date(GetValEditText(pFormUID, "tDateFIN"))

                ' Each line takes the header dates, using SetCurrentLine to move through the
                ' lines.
                For k = 0 To oService.Lines.Count - 1
                    oService.Lines.SetCurrentLine(k)
                    oService.Lines.EndDate = oService.EndDate
                    oService.Lines.StartDate = oService.StartDate
                Next


                i = oService.Update()

                ' Reloads the contract after the update so the final pass works on current data.
                If i = 0 AndAlso oService.GetByKey(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DemandeNum").ValueEx) Then
                    AddLog("Demande de location ponctuelle : Ouverture du contrat Ok => mise à jour ", 0)
                    i = 0
                Else
                    SetStatusBarMessage("LocaOne : Demande de location ponctuelle : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Exit Sub
                End If
            Else
                SetStatusBarMessage("LocaOne : frmAssistantDemandeLocPonc_Validation : Impossible de retrouver le contrat " & SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DemandeNum").ValueEx & ": " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Exit Sub
            End If

            If i = 0 Then
                ' Both paths arrive here with i = 0 and the contract loaded. Its number is
                ' recorded on oAnnul before the final changes.
                oAnnul.ContractID = oService.ContractID.ToString
                oAnnul.AddElements(oService.ContractID.ToString, clsAnnulation.enTypeElement.ContratDeService)
                oService.ContractType = SAPbobsCOM.BoContractTypes.bsctc_Rental

                oService.ServiceType = SAPbobsCOM.BoServiceTypes.st_Repair
                oService.Status = SAPbobsCOM.BoSvcContractStatus.bsc_OK
                oService.StartDate = DStr2Date(GetValEditText(pFormUID, "tDateDeb"))
                oService.EndDate = DStr2Date(GetValEditText(pFormUID, "tDateFIN"))
                ' Both the FININIT and FINCTR user fields receive the same end date.
                oService.UserFields.Fields.Item("U_IXVINOR_FININIT").Value = DStr2Date(GetValEditText(pFormUID, "tDateFIN"))
                oService.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = DStr2Date(GetValEditText(pFormUID, "tDateFIN"))
                ' The customer chosen on the form replaces the placeholder's customer here.
                ' U_TypeLoc is set to "C" whatever the template type.
                oService.CustomerCode = GetValDataSource(pFormUID, "Client", True)
                oService.UserFields.Fields.Item("U_TypeLoc").Value = "C"

                For l = 0 To oService.Lines.Count - 1
                    oService.Lines.SetCurrentLine(l)
                    ' Each line gets the delink group read when the form was loaded.
                    oService.Lines.ItemGroup = oItemGroupsDeLink
                    oService.Lines.EndDate = oService.EndDate
                    oService.Lines.StartDate = oService.StartDate
                Next
                oService.UserFields.Fields.Item("U_IXVINOR_DMDMAT").Value = GetValEditText(pFormUID, "tTypeMat")
                oService.UserFields.Fields.Item("U_IXVINOR_DMDREM").Value = GetValEditText(pFormUID, "tRemarques")
                ' The "Chantier : " prefix followed by the name matches the colon-and-space
                ' pattern that the contract lookup strips when it reads the remarks back.
                oService.Remarks = "Chantier : " & GetValDataSource(pFormUID, "Nom", True)
                ' The cancellation record is saved before this update, inside the same
                ' transaction, so it is undone too if the update fails.
                oAnnul.Save()
                If oService.Update <> 0 Then
                    SetStatusBarMessage("frmAssistantDemandeLocPonc_Validation : Impossible de modifier le contrat préenregistré. " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Exit Sub
                Else
                    ' After a successful update, direct SQL clears the placeholder item and serial
                    ' from the contract's lines and deletes every line numbered above 1. Both run
                    ' before the commit.
                    oRS.DoQuery("Update CTR1 set ManufSN=null, InternalSN=null, ItemCode=Null,ItemName=null,InsId=null WHERE ContractID=" & oService.ContractID.ToString)
                    oRS.DoQuery("DELETE FROM CTR1 WHERE ContractID=" & oService.ContractID.ToString & " and Line>1")
                    AddLog("Demande de location ponctuelle : Mise à jour du contrat effectuée", 0)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
                    ' Clears parameters left on the document-selection form by an earlier run
                    ' before new ones are set.
                    frmSelectionModeleContrat.ResetParam()

                    If SBOapp.MessageBox("Voulez-vous générer le(s) document(s) ""Demande de location ponctuelle""?", 1, "Oui", "Non") = 1 Then
                        frmSelectionModeleContrat.CardCode = GetValDataSource(pFormUID, "Client", True)
                        frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                        frmSelectionModeleContrat.PrefixDoc = "Av_Demande"
                        ' The document step receives the operation number held by oAnnul, along
                        ' with the customer, site and contract number.
                        frmSelectionModeleContrat.Operation = oAnnul.NumOperation
                        frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle de demande de location"
                        frmSelectionModeleContrat.chantier = GetValDataSource(pFormUID, "Nom", True)
                        frmSelectionModeleContrat.ContractID = CInt(oService.ContractID.ToString)
                        frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)

                    End If
                    ' The wizard closes after the optional document step, whether or not documents
                    ' were requested.
                    SBOforms.Item(pFormUID).Close()
                    SBOapp.MessageBox("Demande de location enregistrée")
                End If
            Else
                SetStatusBarMessage("frmAssistantDemandeLocPonc_Validation : Impossible de modifier le contrat que l'on vient de créer. " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If

        Catch ex As Exception
            SetStatusBarMessage("frmAssistantDemandeLocPonc_Validation : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Long, True)
            ' Rollback only runs if a transaction is open, because the exception may come from
            ' before StartTransaction.
            If InTransaction Then EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
        End Try
    End Sub


End Module
