' Routes SAP Business One UI events to the add-in's form handlers and sets up the event filter
' that decides which events reach them. The item-event handler first passes each event to the
' shared selection and licence handlers. It then dispatches on BeforeAction and the extended form
' type, and can cancel an action by setting the bubble flag to False. The form-data handler
' ignores before-action notifications and dispatches the after-action ones by form type. Filters
' are read from a text file in the startup folder and applied as a single set.
Imports System.IO
Imports ObsaTix
Imports LorriNo

Partial Module modLocaOne


    ''' <summary>
    ''' pBubbleEvent is ByRef, so any handler called here can set it to False to stop SAP from
    ''' carrying out a before-action event. Handlers run in order, so a later one can still see the
    ''' flag as True.
    ''' </summary>
    Private Sub SBOapp_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean) Handles SBOapp.ItemEvent

        Try
            ' Gestion des sélection
            LorriNo.frmSelect.ItemEvents(pFormUID, pEvent, pBubbleEvent)

            ' This check sits outside the BeforeAction split, so the licence form gets both the
            ' before and the after notification of each event.
            If pEvent.FormTypeEx = "MG2S_Licence" Then LorriNo.LicenseLib.FrmLicense_ItemEvent(pFormUID, pEvent, pBubbleEvent)

            If pEvent.BeforeAction Then

                Select Case pEvent.FormTypeEx

                    Case "60126"
                        frmContratDeService.ContratDeService_BeforeItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "IXVINOR_FAssRAC"

                        ' Every event on this form except those from the gSelection item goes to
                        ' the document page loader before SAP acts on it.
                        If pEvent.ItemUID <> "gSelection" Then frmAssistantRachat.frmAssistantRachat_LoadDocumentPage(pFormUID, pEvent, pBubbleEvent)

                    Case "IXVINOR_Chant"
                        frmChantiers.frmChantiers_BeforeItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "-133"
                        If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE Then

                            ' Closing a "-133" form is blocked only if other forms are open, the
                            ' active one is not a "133" form, and a "133" form still exists.
                            If SBOforms.Count > 1 Then

                                If SBOforms.ActiveForm.TypeEx <> "133" AndAlso SBOTools.FormTypeExists("133") Then
                                    'sur formulaire précédé detail avec formulaire document
                                    pBubbleEvent = False

                                End If

                            End If

                        End If

                    Case "149"

                        ' The same event goes to every quote wrapper in the shared collection, not
                        ' just the one tied to pFormUID.
                        For Each oFrm As frmDevis In frmDevis.colFormsDevis
                            oFrm.frmDevis_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                        Next

                End Select

                ' Only form types starting with "IXVINOR_FAss" are checked. IXVINOR_FAsDLoc does not
                ' match, so its Next button skips the activity check.
                If pEvent.FormTypeEx.StartsWith("IXVINOR_FAss") Then

                    ' Only a press on bSuivant is checked. Other items and event types on these
                    ' wizards pass through.
                    If pEvent.ItemUID = "bSuivant" Then

                        Select Case pEvent.EventType

                            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED

                                ' A failed activity check shows a short error message and cancels
                                ' the press, so the wizard stays on its current step.
                                If Not CheckActivity(pEvent.FormUID) Then

                                    SBOTools.SetStatusBarMessage("LocaOne : Veuillez vérifier le numéro d'activité associé", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    pBubbleEvent = False

                                End If

                        End Select

                    End If

                End If


            Else

                ' Traitement de la fermeture du document créant pour traiter la fermeture du pop-up

                If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_LOAD AndAlso pEvent.FormTypeEx = "0" Then
                    ' After a form of type "0" loads while a quote is closing, its item "1" is
                    ' clicked in code. This confirms the pop-up without user input.
                    If frmDevis.DevisClosing Then SBOforms.Item(pFormUID).Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                End If

                ' After-action dispatch. The wizard variants that share a case (for example the
                ' three FAssTRF types) use the same handler.
                Select Case pEvent.FormTypeEx

                    Case "60150"
                        frmEquipementClient.FicheEquipement_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "60126"
                        frmContratDeService.ContratDeService_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "134"
                        frmFicheClient.FicheClient_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "IXVINOR_GenDoc"
                        frmGenereDocs.GenereDocs_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "IXVINOR_Chant"
                        frmChantiers.frmChantiers_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "IXVINOR_LocaOne_Params"
                        frmParametres.frmParametres_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "IXVINOR_RemplSouche"
                        frmRemplaceSouche.frmRemplaceSouche_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "IXVINOR_SelModCont"
                        frmSelectionModeleContrat.frmSelectionModeleContrat_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "IXVINOR_FAssMES", "IXVINOR_FAssMESP", "IXVINOR_FAssMESE"
                        frmAssistantMiseEnService.frmAssistantMiseEnService_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "IXVINOR_FAssREN", "IXVINOR_FAssREND"
                        frmAssistantRenouvellement.frmAssistantRenouvellement_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "IXVINOR_FAssTRF", "IXVINOR_FAssTRFW", "IXVINOR_FAssTRFE"
                        frmAssistantTransfert.frmAssistantTransfert_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "IXVINOR_FAssTRFDep"
                        frmAssistantTransfertDepot.frmAssistantTransfertDepot_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "IXVINOR_FAssGEL"
                        frmAssistantGelContrat.frmAssistantGelContrat_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "IXVINOR_FAsDLoc"
                        frmAssistantDemandeLocPonc.frmAssistantDemandeLocPonc_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "IXVINOR_FAssDGEL"
                        frmAssistantDegelContrat.frmAssistantDegelContrat_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "IXVINOR_FAssRUPT", "IXVINOR_FAssRUPTE"
                        frmAssistantRuptureContrat.frmAssistantRuptureContrat_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "IXVINOR_FAssECH"
                        frmAssistantEchange.frmAssistantEchange_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "IXVINOR_FAssPRL", "IXVINOR_FAssPRLE", "IXVINOR_FAssPRLC"
                        frmAssistantProlongeContrat.frmAssistantProlongeContrat_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "IXVINOR_FAssRIN"
                        frmAssistantReintegration.frmAssistantReintegration_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "IXVINOR_FAssRES"
                        frmAssistantDemandeRestitution.frmAssistantDemandeRestitution_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "IXVINOR_FAssFIN"
                        frmAssistantFinContrat.frmAssistantFinContrat_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "IXVINOR_FAssDES", "IXVINOR_FAssDESc"
                        frmAssistantDestruction.frmAssistantDestruction_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "IXVINOR_FAssRAC"
                        frmAssistantRachat.frmAssistantRachat_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "IXVINOR_FAssATR"
                        frmAssistantActuTarifs.frmAssistantActuTarifs_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                    Case "IXVINOR_FAssANN"
                        frmAssistantAnnulations.frmAssistantAnnulation_ItemEvent(pFormUID, pEvent, pBubbleEvent)

                End Select


            End If

        Catch ex As Exception
            ' Errors are reported on the status bar with the event's details and are not
            ' re-thrown. pBubbleEvent keeps whatever value it had when the error occurred.
            SBOTools.SetStatusBarMessage("LocaOne : ItemEvent(FormType=" + pEvent.FormType.ToString + ", Form=" + pEvent.FormUID + ", Item=" + pEvent.ItemUID + ", EventType=" + pEvent.EventType.ToString + ", BeforeAction=" + pEvent.BeforeAction.ToString + ") : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try

    End Sub

    ''' <summary>
    ''' Only after-action data events do anything here. Because every before-action call returns
    ''' early, this handler never cancels a save or load.
    ''' </summary>
    Private Sub SBOapp_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles SBOapp.FormDataEvent

        Try

            If BusinessObjectInfo.BeforeAction Then Exit Sub

            Select Case BusinessObjectInfo.FormTypeEx

                Case "60150"
                    Select Case BusinessObjectInfo.EventType
                        Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD
                            frmEquipementClient.EquipementClient_RefreshData(BusinessObjectInfo.FormUID)

                    End Select

                Case "134"
                    Select Case BusinessObjectInfo.EventType
                        Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD
                            frmFicheClient.FicheClient_RefreshData(BusinessObjectInfo.FormUID)

                    End Select

                Case "60126"
                    Select Case BusinessObjectInfo.EventType
                        Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD
                            frmContratDeService.ContratDeService_RefreshData(BusinessObjectInfo.FormUID)

                        Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD, SAPbouiCOM.BoEventTypes.et_FORM_DATA_UPDATE
                            frmContratDeService.ContratDeService_SaveData(BusinessObjectInfo.FormUID, BusinessObjectInfo.ObjectKey)

                        ' Case ranges compare the enum's numeric values, and the first matching
                        ' Case wins. This empty branch therefore takes every event type numbered
                        ' from FORM_DEACTIVATE to MENU_CLICK, plus data delete, and does nothing
                        ' with them.
                        Case SAPbouiCOM.BoEventTypes.et_FORM_DEACTIVATE To SAPbouiCOM.BoEventTypes.et_MENU_CLICK, _
                             SAPbouiCOM.BoEventTypes.et_FORM_DATA_DELETE

                        Case SAPbouiCOM.BoEventTypes.et_FORM_ACTIVATE
                            frmContratDeService.ContratDeService_GotFocus(BusinessObjectInfo.FormUID)

                    End Select

                Case "149"

                    ' As with item events, each open quote wrapper receives the data event with
                    ' the shared BubbleEvent flag.
                    For Each oFrm As frmDevis In frmDevis.colFormsDevis
                        oFrm.frmDevis_FormDataEvent(BusinessObjectInfo, BubbleEvent)
                    Next


            End Select

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : FormDataEvent(Form=" + BusinessObjectInfo.FormUID + ",Evt=" + BusinessObjectInfo.EventType.ToString + ") : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try

    End Sub

    Private Sub ApplyFilterOnApplication()
        Try

            ' The file is expected next to the executable. Any error, including a missing file or
            ' a bad line, is passed to Fatal.
            LoadFilters(System.Windows.Forms.Application.StartupPath + "\FORMEVENTS.txt", SBOapp)

        Catch ex As Exception
            Fatal(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the full filter set from the file and applies it only after every line has parsed.
    ''' A parse error skips SetFilter, so the application's existing filters stay in place.
    ''' </summary>
    Public Sub LoadFilters(pFileName As String, ByRef SboApp As SAPbouiCOM.Application)
        ' VARIABLES
        Dim line As String
        Dim TypeEv As String
        Dim Filtre As SAPbouiCOM.EventFilter
        Dim FiltresEv As SAPbouiCOM.EventFilters
        Dim LeFichier As StreamReader


        ' Filtre starts as Nothing, so lines that come before the first "Events" header are
        ' ignored.
        Filtre = Nothing
        FiltresEv = New SAPbouiCOM.EventFiltersClass
        ' The reader is opened before the Try. If opening fails, the exception goes straight to
        ' the caller and there is nothing to close.
        LeFichier = New StreamReader(pFileName)
        Try

        While Not LeFichier.EndOfStream

            line = LeFichier.ReadLine

            ' Lecture du fichier des filtres

            If line.StartsWith("Events") Then

                ' TypeEv is everything after the first space. For the line "Events X 5", TypeEv is
                ' "X 5".
                TypeEv = line.Substring(line.IndexOf(" ") + 1)

                ' The event number is read from TypeEv's first space onward: "X 5" gives " 5",
                ' which CInt converts to 5. If TypeEv has no space, IndexOf returns -1 and
                ' Substring throws.
                Filtre = FiltresEv.Add(CType(CInt(TypeEv.Substring(TypeEv.IndexOf(" "))), SAPbouiCOM.BoEventTypes))

            ElseIf Filtre IsNot Nothing Then

                ' Each later line adds the text after its first ">" to the current event's filter.
                ' A line with no ">" gives IndexOf -1, so the whole line is added.
                Filtre.AddEx(line.Substring(line.IndexOf(">") + 1))

            End If

        End While

        ' The assembled filter set replaces the application's filters in one call.
        SboApp.SetFilter(FiltresEv)
        Finally
            ' The reader is closed whether parsing succeeds or throws.
            LeFichier.Close()
        End Try

    End Sub


End Module
