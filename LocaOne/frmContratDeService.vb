' Extends an existing service contract form with a LocaOne sales-parameters tab and a history tab,
' and keeps the added controls bound to the user table @IXVINOR_CONTRATSERVICE.
' ContratDeService_ItemEvent and ContratDeService_BeforeItemEvent route UI events by type and item
' UID to the handlers. ContratDeService_Load injects the controls once, through direct item
' creation and one batch XML, and CorrigePositions re-applies their layout on each resize.
' ContratDeService_RefreshData reads or creates the contract's row, ContratDeService_SaveData
' writes the bound values back through the UserTable API, and ContratDeService_TDoc_Select refills
' the series combo from the chosen document type. Other handlers open the linked document, the
' Word template selector and a period preview, and most of them look the form up in SBOforms by
' its UID.
Imports System.Xml
Imports LorriNo
Imports LorriNo.SBOTools
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports Word = Microsoft.Office.Interop.Word
Imports BelmeZo
Imports IXVINOR_Waiter

Partial Module frmContratDeService


#Region "events"
    ''' <summary>
    ''' Handles after-action item events. It dispatches first by event type and then by item UID,
    ''' and a type or UID not listed here falls through with no effect. pBubbleEvent is never
    ''' changed, so this handler does not cancel any event.
    ''' </summary>
    Sub ContratDeService_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)

        Select Case pEvent.EventType

            Case BoEventTypes.et_FORM_LOAD
                ' ContratDeService_Load returns at once when the LocaOne data source already
                ' exists, so a repeated load event adds nothing twice.
                ContratDeService_Load(pFormUID)

            Case BoEventTypes.et_FORM_RESIZE
                ' On each resize the fixed geometry of the added items is sent again through
                ' CorrigePositions, and the pane level is then cycled.
                ContratDeService_Resize(pFormUID)

            Case BoEventTypes.et_CHOOSE_FROM_LIST
                ' ChooseFromList acts only on the IXVINOR_TNDoc edit and ignores every other item.
                ChooseFromList(pFormUID, pEvent)

            Case BoEventTypes.et_ITEM_PRESSED

                ' The two folders change the pane level, IXVINOR_Avt opens the Word template
                ' selector, and the remaining IXVINOR_ buttons act on the linked document or
                ' preview the periods.
                Select Case pEvent.ItemUID
                    Case "IXVINOR_Avt"
                        ContratDeService_GenereWord_Click(pFormUID)
                    Case "IXVINOR_Vtes"
                        ContratDeService_Ventes_Click(pFormUID)
                    Case "IXVINOR_Hist"
                        ContratDeService_Historique_Click(pFormUID)
                    Case "IXVINOR_AjL"
                        ContratDeService_AjoutLigne_Click(pFormUID)
                    Case "IXVINOR_SuL"
                        ContratDeService_SupprimeLigne_Click(pFormUID)
                    Case "IXVINOR_FNDoc"
                        IXVINOR_FNDoc_Click(pFormUID)
                    Case "IXVINOR_BSDoc"
                        IXVINOR_BSDoc_Click(pFormUID)
                    Case "IXVINOR_BNDoc"
                        IXVINOR_BNDoc_Click(pFormUID)
                    Case "IXVINOR_BPrev"
                        IXVINOR_BPrev_Click(pFormUID)
                End Select

            ' When the target document type changes, the series combo is reloaded and reset to the
            ' default series, because pConserveSelect keeps its default of False here.
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Select Case pEvent.ItemUID
                    Case "IXVINOR_TDoc"
                        ContratDeService_TDoc_Select(pFormUID)
                End Select

        End Select

    End Sub

    ''' <summary>
    ''' Handles before-action events, where a handler can still influence the standard behaviour.
    ''' Only link presses in the history grid are routed, and pBubbleEvent is passed on to that
    ''' handler unchanged from here.
    ''' </summary>
    Sub ContratDeService_BeforeItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)

        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                Select Case pEvent.ItemUID
                    Case "IXVINOR_GHis"
                        ContratDeService_LoadDocOfHisto(pFormUID, pEvent, pBubbleEvent)
                End Select
        End Select

    End Sub

#End Region

#Region "Matrice de données de vente"
    Sub MatrixVte_ManageEnabled(ByVal pFormUID As String)


    End Sub

    Sub MatrixVte_LoadData(ByVal pFormUID As String)


    End Sub

    Sub MatrixVte_AjouteLigne(ByVal pFormUID As String)

    End Sub

    Sub MatrixVte_SupprimeLigne(ByVal pFormUID As String)

    End Sub

    Sub MatrixVte_Clean(ByVal pFormUID As String)

    End Sub

#End Region

    ''' <summary>
    ''' Re-applies the geometry of the added items in a single batch update for the form pFormUID.
    ''' Most coordinates are absolute numbers, so those items keep their place whatever the new form
    ''' size. IXVINOR_Avt reads the current Top and Height of item 53 on each call, so it follows
    ''' that item when the form is resized, and from_pane and to_pane 0 show it on every pane. The
    ''' items declared with panes 8 stay on the sales tab.
    ''' </summary>
    Sub CorrigePositions(ByVal pFormUID As String)

        Try


            Dim PositionsXML As String
            ' The XML is assembled as text, with pFormUID and the live Top and Height of item 53
            ' concatenated into the attribute values.
            PositionsXML = "<?xml version=""1.0"" encoding=""UTF-16"" ?>" & _
                    "<Application>" & _
                    "<forms>" & _
                    "<action type=""update"">" & _
                    "<form uid=""" & pFormUID & """ >" & _
                    "<items>" & _
                    "<action type=""update"">" & _
                    " <item uid=""IXVINOR_F01"" type=""100"" left=""24"" tab_order=""0"" width=""328"" top=""143"" height=""53"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    " <AutoManagedAttribute /><specific />" & _
                    "</item>" & _
                    " <item uid=""IXVINOR_F01L"" type=""8"" left=""31"" tab_order=""0"" width=""121"" top=""136"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    " <AutoManagedAttribute /><specific caption=""Modele de document"" />" & _
                    " </item>" & _
                    " <item uid=""IXVINOR_TNDoc"" type=""16"" left=""62"" tab_order=""0"" width=""80"" top=""160"" height=""14"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    " <AutoManagedAttribute /> <specific TabOrder=""0"" ChooseFromListUID=""IXVINOR_CFLDev"" ChooseFromListAlias=""DocNum""> <databind databound=""1"" table="""" alias=""IXVINOR_TNDoc"" />" & _
                    "</specific>" & _
                    " </item>" & _
                    " <item uid=""IXVINOR_FNDoc"" type=""116"" left=""45"" tab_order=""0"" width=""12"" top=""160"" height=""11"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto=""IXVINOR_TNDoc"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "  <AutoManagedAttribute><Attribute id=""2"" description=""editable"" modeView=""1"" /></AutoManagedAttribute>" & _
                    "  <specific linkedObject="""" LinkedObjectType="""" />" & _
                    "  </item>" & _
                    " <item uid=""IXVINOR_BSDoc"" type=""4"" left=""144"" tab_order=""0"" width=""78"" top=""158"" height=""19"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "  <AutoManagedAttribute />" & _
                    "  <specific caption=""Selectionner"" />" & _
                    "  </item>" & _
                    "<item uid=""IXVINOR_LFrq"" type=""8"" left=""460"" tab_order=""0"" width=""50"" top=""140"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /> <specific caption=""Périodicité"" />" & _
                    "</item>" & _
                    "<item uid=""IXVINOR_FQte"" type=""16"" left=""520"" tab_order=""0"" width=""16"" top=""140"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto=""IXVINOR_LFrq"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /> <specific TabOrder=""0""><databind databound=""1"" table=""@IXVINOR_CONTRATSERVICE"" alias=""U_FrequQte""/></specific>" & _
                    "</item>" & _
                    "<item uid=""IXVINOR_FUnt"" type=""113"" left=""536"" tab_order=""0"" width=""84"" top=""140"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""1"" right_just=""0"" description="""" linkto="""" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /> <specific AffectsFormMode=""1"" TabOrder=""0""><databind databound=""1"" table=""@IXVINOR_ContratService"" alias=""U_FrequUnite"" /></specific>" & _
                    "</item>" & _
                    "<item uid=""IXVINOR_LJG"" type=""8"" left=""460"" tab_order=""0"" width=""100"" top=""157"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /> <specific caption=""Jour de génération"" />" & _
                    "</item>" & _
                    "<item uid=""IXVINOR_TJG"" type=""16"" left=""570"" tab_order=""0"" width=""50"" top=""157"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto=""IXVINOR_LJG"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /> <specific TabOrder=""0""><databind databound=""1"" table=""@IXVINOR_CONTRATSERVICE"" alias=""U_JourGen""/></specific>" & _
                    "</item>" & _
                    "<item uid=""IXVINOR_LDoc"" type=""8"" left=""460"" tab_order=""0"" width=""85"" top=""191"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /> <specific caption=""Document généré"" />" & _
                    "</item>" & _
                    "<item uid=""IXVINOR_TDoc"" type=""113"" left=""550"" tab_order=""0"" width=""70"" top=""191"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""1"" right_just=""0"" description="""" linkto="""" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /> <specific AffectsFormMode=""1"" TabOrder=""0""><databind databound=""1"" table=""@IXVINOR_ContratService"" alias=""U_TypeDoc"" /></specific>" & _
                    "</item>" & _
                    "<item uid=""IXVINOR_LSou"" type=""8"" left=""460"" tab_order=""0"" width=""50"" top=""208"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /> <specific caption=""Souche"" />" & _
                    "</item>" & _
                    "<item uid=""IXVINOR_TSou"" type=""113"" left=""520"" tab_order=""0"" width=""100"" top=""208"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""1"" right_just=""0"" description="""" linkto="""" forecolor=""0"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /> <specific AffectsFormMode=""1"" TabOrder=""0""><databind databound=""1"" table=""@IXVINOR_ContratService"" alias=""U_Souche"" /></specific>" & _
                    "</item>" & _
                    "<item uid=""IXVINOR_LAltT"" type=""8"" left=""24"" tab_order=""0"" width=""160"" top=""238"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /><specific caption=""Message d'alerte à la génération : "" />" & _
                    "</item>" & _
                    "<item uid=""IXVINOR_AltT"" type=""16"" left=""180"" tab_order=""0"" width=""440"" top=""238"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto=""IXVINOR_LFrq"" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /><specific TabOrder=""0""><databind databound=""1"" table=""@IXVINOR_CONTRATSERVICE"" alias=""U_AlerteTxt""/></specific>" & _
                    "</item>" & _
                    "<item uid=""IXVINOR_LAltD"" type=""8"" left=""24"" tab_order=""0"" width=""220"" top=""256"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /><specific caption=""Ne l'afficher que si la période inclue cette date : "" />" & _
                    "</item>" & _
                    "<item uid=""IXVINOR_AltD"" type=""16"" left=""245"" tab_order=""0"" width=""65"" top=""256"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto=""IXVINOR_LFrq"" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /><specific TabOrder=""0""><databind databound=""1"" table=""@IXVINOR_CONTRATSERVICE"" alias=""U_AlerteDate""/></specific>" & _
                    "</item>" & _
                    "<item uid=""IXVINOR_BPrev"" type=""4"" left=""460"" tab_order=""0"" width=""160"" top=""270"" height=""19"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute />" & _
                    "<specific caption=""Prévisualiser périodes"" />" & _
                    "</item>" & _
                    " <item uid=""IXVINOR_BPrev"" type=""4"" left=""460"" tab_order=""0"" width=""160"" top=""" & SBOforms.Item(pFormUID).Items.Item("53").Top.ToString & """ height=""" & SBOforms.Item(pFormUID).Items.Item("53").Height.ToString & """ visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "  <AutoManagedAttribute />" & _
                    "  <specific caption=""Prévisualiser périodes"" />" & _
                    "  </item>" & _
                    " <item uid=""IXVINOR_Avt"" type=""4"" left=""200"" tab_order=""0"" width=""160"" top=""" & SBOforms.Item(pFormUID).Items.Item("53").Top.ToString & """ height=""" & SBOforms.Item(pFormUID).Items.Item("53").Height.ToString & """ visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "  <AutoManagedAttribute />" & _
                    "  <specific caption=""Générer un document Word"" />" & _
                    "  </item>"

            ' The update action is closed, and the Settings element is sent in the same form
            ' update as the item changes.
            PositionsXML = PositionsXML & _
                    "</action>" & _
                    "</items>" & _
                    "<Settings Enabled=""0"" MatrixUID=""1"" EnableRowFormat=""1""/>" & _
                    "</form>" & _
                    "</action>" & _
                    "</forms>" & _
                    "</Application>"

            ' LoadBatchActions applies the whole update in one call, and any COM failure raised
            ' while applying it is caught below.
            SBOapp.LoadBatchActions(PositionsXML)

        Catch ex As System.Runtime.InteropServices.COMException
            ' COM error -7001 is passed over silently, and any other COM error is shown on the
            ' status bar with its message and stack trace. Only COMException is caught here, so
            ' other exceptions reach ContratDeService_Resize, whose handler reports them and
            ' unfreezes the form.
            If ex.ErrorCode <> -7001 Then
                SBOTools.SetStatusBarMessage("LocaOne : CorrigePositons : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(20, BoMessageTime), True)
            End If
        End Try

    End Sub
    
#Region "Spécifique Contrat de service"

    ''' <summary>
    ''' Resets the LocaOne controls to the values used for a new contract: periodicity 1 with unit
    ''' M, document type F, series 0, and empty generation day, quotation number and alert fields.
    ''' These are the same defaults that ContratDeService_RefreshData writes when it creates a
    ''' missing row. PaneLevel 4 is set last, so the form returns to that pane after the reset.
    ''' </summary>
    Sub ContratDeService_MenuNouveau_Click(ByVal pFormUID As String)

        Dim vForm As Form = SBOforms.Item(pFormUID)
        CType(vForm.Items.Item("IXVINOR_FQte").Specific, SAPbouiCOM.EditText).Value = "1"
        CType(vForm.Items.Item("IXVINOR_FUnt").Specific, ComboBox).Select("M", BoSearchKey.psk_ByValue)
        CType(vForm.Items.Item("IXVINOR_TJG").Specific, EditText).Value = ""
        CType(vForm.Items.Item("IXVINOR_TNDoc").Specific, EditText).Value = ""
        CType(vForm.Items.Item("IXVINOR_TDoc").Specific, ComboBox).Select("F", BoSearchKey.psk_ByValue)
        ' Value 0 is the default-series entry that both Load and ContratDeService_TDoc_Select put
        ' first in the series combo.
        CType(vForm.Items.Item("IXVINOR_TSou").Specific, ComboBox).Select("0", BoSearchKey.psk_ByValue)
        CType(vForm.Items.Item("IXVINOR_AltT").Specific, EditText).Value = ""
        CType(vForm.Items.Item("IXVINOR_AltD").Specific, EditText).Value = ""

        SBOforms.Item(pFormUID).PaneLevel = 4

    End Sub

    Sub ContratDeService_MoveRec(ByVal pFormUID As String)

    End Sub

    ''' <summary>
    ''' Injects all LocaOne controls into the contract form in a fixed order. It widens the form if
    ''' needed, adds the two folders by API, sends one batch XML with the data sources, items and
    ''' choose-from-list, and then creates the history grid, which copies the rectangle of item 89.
    ''' Any exception is shown on the status bar and in a message box, and the steps after the one
    ''' that failed are not run.
    ''' </summary>
    Sub ContratDeService_Load(ByVal pFormUID As String)

        Try
            'Declaration des variables
            Dim vForm As Form = SBOapp.Forms.Item(pFormUID) 'Declaration du formulaire

            ' Load runs only once per form: the DB data source on @IXVINOR_CONTRATSERVICE is added
            ' by the batch XML below, so its presence means the items already exist. Adding them
            ' again would fail on duplicate UIDs. RefreshData relies on this test to call Load on
            ' demand.
            If SBOTools.DBSourceExists(pFormUID, "@IXVINOR_CONTRATSERVICE") Then Exit Sub
            ' A form narrower than 656 gains 100 in width, and a wider form is left as it is. For
            ' example, a width of 600 becomes 700, while 656 stays 656.
            If vForm.Width < 656 Then vForm.Resize(vForm.Width + 100, vForm.Height)

            ' Both new folders below bind to this same one-character user data source.
            vForm.DataSources.UserDataSources.Add("IXVINOR_DSF", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)

            Dim newItem As SAPbouiCOM.Item

            ' Both folders get the same Left, Top and Width values, and their order as tabs comes
            ' from the GroupWith calls.
            newItem = vForm.Items.Add("IXVINOR_Vtes", BoFormItemTypes.it_FOLDER)
            newItem.Left = 712
            newItem.Top = 93
            newItem.Width = 89
            Dim oFolder As Folder = newItem.Specific
            oFolder.Caption = "Données ventes LocaOne"
            ' Grouping with the existing folder "540000151" makes the sales folder one of the
            ' form's tabs. The history folder then joins through IXVINOR_Vtes.
            oFolder.GroupWith("540000151")
            oFolder.DataBind.SetBound(True, "", "IXVINOR_DSF")

            newItem = vForm.Items.Add("IXVINOR_Hist", BoFormItemTypes.it_FOLDER)
            newItem.Left = 712
            newItem.Top = 93
            newItem.Width = 89
            oFolder = newItem.Specific
            oFolder.Caption = "Historique"
            oFolder.GroupWith("IXVINOR_Vtes")
            oFolder.DataBind.SetBound(True, "", "IXVINOR_DSF")


            ' The batch is built in pieces: the header, the data sources, an empty Menus element,
            ' the items, and then the choose-from-list definitions and closing settings.
            Dim PosXML As String

            'Positionnement des boutons
            PosXML = "<?xml version=""1.0"" encoding=""UTF-16"" ?>"

            ' The batch adds the DB source whose presence marks the form as loaded. It also adds
            ' the user data source IXVINOR_TNDoc, 20 characters, which holds the linked quotation
            ' number.
            PosXML = PosXML & _
                    "<Application>" & _
                    "<forms>" & _
                    "<action type=""update"">" & _
                    "<form uid=""" & pFormUID & """ >"

            'Creation de datasources invisibles
            PosXML = PosXML & _
                        "<datasources>" & _
                            "<dbdatasources>" & _
                                "<action type=""add"">" & _
                                    "<datasource tablename=""@IXVINOR_CONTRATSERVICE""/>" & _
                                "</action>" & _
                            "</dbdatasources>" & _
                            "<userdatasources>" & _
                                "<action type=""add"">" & _
                                    "<datasource uid=""IXVINOR_DS0"" type=""0"" size=""4"" />" & _
                                    "<datasource uid=""IXVINOR_DS1"" type=""0"" size=""4"" />" & _
                                    "<datasource uid=""IXVINOR_TNDoc"" type=""9"" size=""20"" />" & _
                                "</action>" & _
                            "</userdatasources>" & _
                        "</datasources>"

            'MODIFICATION DES MENUS DISPONIBLES
            PosXML = PosXML & _
                    "<Menus/>"

            'PROPOSITION DES PARAMETRES DU GENERATEUR DE DOCUMENTS

            PosXML = PosXML & _
                    "<items>" & _
                    "<action type=""add"">" & _
                    "<item uid=""IXVINOR_Avt"" type=""4"" left=""200"" tab_order=""0"" width=""160"" top=""" & vForm.Items.Item("53").Top.ToString & """ height=""" & vForm.Items.Item("53").Height.ToString & """ visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute />" & _
                    "<specific caption=""Générer un document Word"" />" & _
                    "</item>"

            'F01 : Groupage loca-one
            PosXML = PosXML & _
                    " <item uid=""IXVINOR_F01"" type=""100"" left=""24"" tab_order=""0"" width=""328"" top=""143"" height=""53"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    " <AutoManagedAttribute />" & _
                    "<specific />" & _
                    "</item>" & _
                    " <item uid=""IXVINOR_F01L"" type=""8"" left=""31"" tab_order=""0"" width=""121"" top=""136"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    " <AutoManagedAttribute />" & _
                    "<specific caption=""Modele de document"" />" & _
                    " </item>" & _
                    " <item uid=""IXVINOR_TNDoc"" type=""16"" left=""62"" tab_order=""0"" width=""80"" top=""160"" height=""14"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    " <AutoManagedAttribute />" & _
                    " <specific TabOrder=""0"" ChooseFromListUID=""IXVINOR_CFLDev"" ChooseFromListAlias=""DocNum"">" & _
                    " <databind databound=""1"" table="""" alias=""IXVINOR_TNDoc"" />" & _
                    "</specific>" & _
                    " </item>" & _
                    " <item uid=""IXVINOR_FNDoc"" type=""116"" left=""45"" tab_order=""0"" width=""12"" top=""160"" height=""11"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto=""IXVINOR_TNDoc"" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "  <AutoManagedAttribute><Attribute id=""2"" description=""editable"" modeView=""1"" /></AutoManagedAttribute>" & _
                    "  <specific linkedObject="""" LinkedObjectType="""" />" & _
                    "  </item>" & _
                    " <item uid=""IXVINOR_BSDoc"" type=""4"" left=""144"" tab_order=""0"" width=""78"" top=""158"" height=""19"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "  <AutoManagedAttribute />" & _
                    "  <specific caption=""Selectionner"" />" & _
                    "  </item>" & _
                    " <item uid=""IXVINOR_BNDoc"" type=""4"" left=""226"" width=""78"" top=""158"" height=""19"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"">" & _
                    "  <specific caption=""Nouveau"" />" & _
                    "  </item>"

            ' From here on, the pane-8 edits and combos are bound directly to columns of
            ' @IXVINOR_CONTRATSERVICE. Their values therefore land in the DB data source that
            ' SaveData reads at its Offset, and each label is tied to its field through linkto.
            PosXML = PosXML & _
                    "<item uid=""IXVINOR_LFrq"" type=""8"" left=""460"" tab_order=""0"" width=""50"" top=""140"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /> <specific caption=""Périodicité"" />" & _
                    "</item>" & _
                    "<item uid=""IXVINOR_FQte"" type=""16"" left=""520"" tab_order=""0"" width=""16"" top=""140"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto=""IXVINOR_LFrq"" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /> <specific TabOrder=""0""><databind databound=""1"" table=""@IXVINOR_CONTRATSERVICE"" alias=""U_FrequQte""/></specific>" & _
                    "</item>"
            ' Periodicity unit combo with the values J, S, M and A. Because disp_desc is 1, the
            ' French description is shown while the letter is stored; for example M is displayed
            ' as Mois and saved as M.
            PosXML = PosXML & _
                    "<item uid=""IXVINOR_FUnt"" type=""113"" left=""536"" tab_order=""0"" width=""84"" top=""140"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""1"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute />" & _
                    " <specific AffectsFormMode=""1"" TabOrder=""0""><ValidValues><action type=""add""><ValidValue value=""J""  description=""Jour(s)"" /><ValidValue value=""S""  description=""Semaine(s)"" /><ValidValue value=""M""  description=""Mois"" /><ValidValue value=""A""  description=""An(s)"" /></action></ValidValues>" & _
                    "<databind databound=""1"" table=""@IXVINOR_ContratService"" alias=""U_FrequUnite"" /></specific>" & _
                    "</item>"
            ' Generation day, bound to U_JourGen. IXVINOR_BPrev_Click refuses to preview the
            ' periods while this field is empty.
            PosXML = PosXML & _
                    "<item uid=""IXVINOR_LJG"" type=""8"" left=""460"" tab_order=""0"" width=""100"" top=""157"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /> <specific caption=""Jour de génération"" />" & _
                    "</item>" & _
                    "<item uid=""IXVINOR_TJG"" type=""16"" left=""570"" tab_order=""0"" width=""50"" top=""157"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto=""IXVINOR_LJG"" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /> <specific TabOrder=""0""><databind databound=""1"" table=""@IXVINOR_CONTRATSERVICE"" alias=""U_JourGen""/></specific>" & _
                    "</item>"
            ' Target document type, C, L or F. ContratDeService_TDoc_Select maps these letters to
            ' the object codes 17, 15 and 13 when it reloads the series.
            PosXML = PosXML & _
                    "<item uid=""IXVINOR_LDoc"" type=""8"" left=""460"" tab_order=""0"" width=""85"" top=""191"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /> <specific caption=""Document généré"" />" & _
                    "</item>" & _
                    "<item uid=""IXVINOR_TDoc"" type=""113"" left=""550"" tab_order=""0"" width=""70"" top=""191"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""1"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /> <specific AffectsFormMode=""1"" TabOrder=""0""><ValidValues><action type=""add""><ValidValue value=""C""  description=""Commande"" /><ValidValue value=""L""  description=""Livraison"" /><ValidValue value=""F""  description=""Facture"" /></action></ValidValues>" & _
                    "<databind databound=""1"" table=""@IXVINOR_ContratService"" alias=""U_TypeDoc"" /></specific>" & _
                    "</item>"
            ' The series combo starts with only the value 0. ContratDeService_TDoc_Select later
            ' replaces this list with the series of the chosen document type, keeping 0 as the
            ' first entry.
            PosXML = PosXML & _
                    "<item uid=""IXVINOR_LSou"" type=""8"" left=""460"" tab_order=""0"" width=""50"" top=""208"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /> <specific caption=""Souche"" />" & _
                    "</item>" & _
                    "<item uid=""IXVINOR_TSou"" type=""113"" left=""520"" tab_order=""0"" width=""100"" top=""208"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""1"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /> " & _
                    "<specific AffectsFormMode=""1"" TabOrder=""0""><ValidValues><action type=""add""><ValidValue value=""0""  description=""(souche par défaut)"" /></action></ValidValues><databind databound=""1"" table=""@IXVINOR_ContratService"" alias=""U_Souche"" /></specific>" & _
                    "</item>"
            ' Alert text, and the date that limits when the alert is shown. SaveData converts this
            ' date with SBOTools.DStr2Date before storing it.
            PosXML = PosXML & _
                    "<item uid=""IXVINOR_LAltT"" type=""8"" left=""24"" tab_order=""0"" width=""160"" top=""238"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /> <specific caption=""Message d'alerte à la génération : "" />" & _
                    "</item>" & _
                    "<item uid=""IXVINOR_AltT"" type=""16"" left=""180"" tab_order=""0"" width=""440"" top=""238"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto=""IXVINOR_LFrq"" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /> <specific TabOrder=""0""><databind databound=""1"" table=""@IXVINOR_CONTRATSERVICE"" alias=""U_AlerteTxt""/></specific>" & _
                    "</item>" & _
                    "<item uid=""IXVINOR_LAltD"" type=""8"" left=""24"" tab_order=""0"" width=""220"" top=""256"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /> <specific caption=""Ne l'afficher que si la période inclue cette date : "" />" & _
                    "</item>" & _
                    "<item uid=""IXVINOR_AltD"" type=""16"" left=""245"" tab_order=""0"" width=""65"" top=""256"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto=""IXVINOR_LFrq"" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "<AutoManagedAttribute /> <specific TabOrder=""0""><databind databound=""1"" table=""@IXVINOR_CONTRATSERVICE"" alias=""U_AlerteDate""/></specific>" & _
                    "</item>"

            ' IXVINOR_BPrev uses pane 0 and the Top and Height of item 53, as IXVINOR_Avt does, so
            ' both buttons sit on the same row. RefreshData and the sales folder click then show
            ' or hide it depending on combo 107.
            PosXML = PosXML & _
                    " <item uid=""IXVINOR_BPrev"" type=""4"" left=""460"" tab_order=""0"" width=""160"" top=""" & vForm.Items.Item("53").Top.ToString & """ height=""" & vForm.Items.Item("53").Height.ToString & """ visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                    "  <AutoManagedAttribute />" & _
                    "  <specific caption=""Prévisualiser périodes"" />" & _
                    "  </item>"

            ' A system entry is declared first in the choose-from-list collection, before the
            ' custom quotation list.
            PosXML = PosXML & _
                    "</action>" & _
                    "</items>" & _
                    "<ChooseFromListCollection>" & _
                    "<action type=""add"">" & _
                    "<ChooseFromList UniqueID=""-1"" ObjectType=""-1"" MultiSelection=""0"" IsSystem=""1""/>"

            ' IXVINOR_CFLDev lists documents of the numeric object type of
            ' BoLinkedObject.lf_Quotation. IXVINOR_TNDoc refers to it through the DocNum alias.
            PosXML = PosXML & _
                    "<ChooseFromList UniqueID=""IXVINOR_CFLDev"" ObjectType=""" & CInt(SAPbouiCOM.BoLinkedObject.lf_Quotation).ToString & """ MultiSelection=""0"" IsSystem=""0""> "
            PosXML = PosXML & _
                    " <conditions>"
            ' A single condition, Series equal to the parameter series, filters the list. The
            ' parameter value is spliced into cond_value between this string piece and the one
            ' that follows.
            PosXML = PosXML & _
                    "   <condition bracket_open_num=""1"" bracket_close_num=""1"" cond_end_val="""" cond_value="""
            ' GetByKey positions the parameter table on row 1, and the next statement reads
            ' U_Souche from that row, so these two calls must stay in this order.
            ' IXVINOR_BNDoc_Click reads the same field to choose the series of a new document.
            SBOcomp.UserTables.Item("IXVINOR_LOCAONE_PARAMS").GetByKey("1")
            PosXML = PosXML & SBOcomp.UserTables.Item("IXVINOR_LOCAONE_PARAMS").UserFields.Fields.Item("U_Souche").Value.ToString
            PosXML = PosXML & _
                    """ operation=""1"" relationship=""0"" compare_fields=""0"" alias=""Series"" compared_field_alias=""""/>"
            PosXML = PosXML & _
                    " </conditions>"

            PosXML = PosXML & _
                    "</ChooseFromList>"
            PosXML = PosXML & _
                    "</action>" & _
                    "</ChooseFromListCollection>" & _
                    "<DataBrowser/>" & _
                    "<Settings Enabled=""0"" MatrixUID=""1"" EnableRowFormat=""1""/>" & _
                    "</form>" & _
                    "</action>" & _
                    "</forms>" & _
                    "</Application>"

            ' Applying this batch creates the DB data source, so any later call to
            ' ContratDeService_Load exits at its first test.
            SBOapp.LoadBatchActions(PosXML)

            ' The history grid is added by API after the batch, on pane 9, and takes the Left,
            ' Top, Width and Height of item 89 so it covers that area on the history tab.
            newItem = vForm.Items.Add("IXVINOR_GHis", BoFormItemTypes.it_GRID)
            newItem.FromPane = 9
            newItem.ToPane = 9
            newItem.Left = vForm.Items.Item("89").Left
            newItem.Top = vForm.Items.Item("89").Top
            newItem.Width = vForm.Items.Item("89").Width
            newItem.Height = vForm.Items.Item("89").Height
            Dim gridHis As Grid = newItem.Specific
            ' The grid is given a DataTable named IXVINOR_THis. RefreshData later calls
            ' GridHisto_LoadData for this form.
            vForm.DataSources.DataTables.Add("IXVINOR_THis")
            gridHis.DataTable = vForm.DataSources.DataTables.Item("IXVINOR_THis")

            ' The grid item is disabled so its cells cannot be edited.
            newItem.Enabled = False

            ' The quotation number source starts empty until RefreshData copies U_NumDevis into
            ' it.
            SBOTools.SetValDataSource(pFormUID, "IXVINOR_TNDoc", "", True)

            ' PaneLevel 4 is set only after all the items exist, so the form opens on that pane
            ' rather than on the sales or history panes.
            vForm.PaneLevel = 4

        Catch ex As System.Exception
            SBOTools.StatusBarSetText("LocaOne : ContratDeService_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")
            SBOapp.MessageBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Re-applies the positions of the added items, then sets PaneLevel to 4 and back to the saved
    ''' value. This round trip makes the pane visibility apply again to the repositioned items; a
    ''' form already on pane 4 ends on pane 4.
    ''' </summary>
    Sub ContratDeService_Resize(ByVal pFormUID As String)

        Try
            CorrigePositions(pFormUID)
            Dim orgPaneLevel As Integer = SBOforms.Item(pFormUID).PaneLevel
            SBOforms.Item(pFormUID).PaneLevel = 4
            SBOforms.Item(pFormUID).PaneLevel = orgPaneLevel
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : ContratDeService_Resize : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(5, BoMessageTime), True)
            ' The error path also unfreezes the form, whichever step failed.
            SBOforms.Item(pFormUID).Freeze(False)
        End Try

    End Sub

    ''' <summary>
    ''' Loads the LocaOne settings of the contract whose number is shown in item 10. If the DB
    ''' source is missing, Load runs first, so this method also works before the form-load event has
    ''' been handled. When no row matches, a row with default values is inserted into the user table
    ''' and the query runs again; if the source is still empty, the controls receive the defaults
    ''' directly. Afterwards the quotation number, the series list, the history grid, the preview
    ''' button and the form mode are brought in line with the loaded row.
    ''' </summary>
    Sub ContratDeService_RefreshData(ByVal pFormUID As String)
        ' One Conditions object is built and reused for both queries.
        Dim oCons As SAPbouiCOM.Conditions
        oCons = New SAPbouiCOM.Conditions

        Try
            Dim vForm As Form = SBOapp.Forms.Item(pFormUID)    'Declaration du formulaire


            If Not SBOTools.DBSourceExists(pFormUID, "@IXVINOR_CONTRATSERVICE") Then
                ContratDeService_Load(pFormUID)
            End If

            Dim ContractID As EditText = vForm.Items.Item("10").Specific
            Dim oCon As SAPbouiCOM.Condition

            ' A single bracketed condition selects the row whose Code equals the displayed
            ' contract number; for example, contract 125 selects the row with Code 125.
            oCon = oCons.Add()
            oCon.BracketOpenNum = 1
            oCon.Alias = "Code"
            oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCon.CondVal = ContractID.Value
            oCon.BracketCloseNum = 1
            ' Query replaces the source content with the matching rows. Code is the key of a user
            ' table, so at most one row can match.
            vForm.DataSources.DBDataSources.Item("@IXVINOR_CONTRATSERVICE").Query(oCons)


            ' When the contract has no row yet, one is inserted using the contract number as both
            ' Code and Name. It gets periodicity 1 M, document type F and series 0.
            If vForm.DataSources.DBDataSources.Item("@IXVINOR_CONTRATSERVICE").Size = 0 Then
                Dim LocaOneData As UserTable

                LocaOneData = SBOcomp.UserTables.Item("IXVINOR_CONTRATSERVICE")
                LocaOneData.Code = ContractID.Value
                LocaOneData.Name = ContractID.Value
                LocaOneData.UserFields.Fields.Item("U_FrequQte").Value = "1"
                LocaOneData.UserFields.Fields.Item("U_FrequUnite").Value = "M"
                LocaOneData.UserFields.Fields.Item("U_JourGen").Value = ""
                LocaOneData.UserFields.Fields.Item("U_TypeDoc").Value = "F"
                LocaOneData.UserFields.Fields.Item("U_Souche").Value = "0"
                LocaOneData.UserFields.Fields.Item("U_AlerteTxt").Value = ""
                LocaOneData.UserFields.Fields.Item("U_AlerteDate").Value = ""
                LocaOneData.UserFields.Fields.Item("U_NumDevis").Value = String.Empty
                ' Whether the row now exists is decided by the query that follows, not by the
                ' return value of Add.
                LocaOneData.Add()

                'Rechargement...
                vForm.DataSources.DBDataSources.Item("@IXVINOR_CONTRATSERVICE").Query(oCons)
                ' If the row still cannot be read, the controls receive the same defaults so the
                ' form shows consistent values.
                If vForm.DataSources.DBDataSources.Item("@IXVINOR_CONTRATSERVICE").Size = 0 Then
                    CType(vForm.Items.Item("IXVINOR_FQte").Specific, SAPbouiCOM.EditText).Value = "1"
                    CType(vForm.Items.Item("IXVINOR_FUnt").Specific, ComboBox).Select("M", BoSearchKey.psk_ByValue)
                    CType(vForm.Items.Item("IXVINOR_TJG").Specific, EditText).Value = ""
                    CType(vForm.Items.Item("IXVINOR_TDoc").Specific, ComboBox).Select("F", BoSearchKey.psk_ByValue)
                    CType(vForm.Items.Item("IXVINOR_TSou").Specific, ComboBox).Select("0", BoSearchKey.psk_ByValue)
                    CType(vForm.Items.Item("IXVINOR_AltT").Specific, EditText).Value = ""
                    CType(vForm.Items.Item("IXVINOR_AltD").Specific, EditText).Value = ""
                End If

            End If

            ' U_NumDevis is copied into the user data source IXVINOR_TNDoc, which the quotation
            ' edit is bound to. When there is no row, that source is cleared instead.
            If vForm.DataSources.DBDataSources.Item("@IXVINOR_CONTRATSERVICE").Size > 0 Then
                SBOTools.SetValDataSource(pFormUID, "IXVINOR_TNDoc", vForm.DataSources.DBDataSources.Item("@IXVINOR_CONTRATSERVICE").GetValue("U_NumDevis", 0), True)
            Else
                SBOTools.SetValDataSource(pFormUID, "IXVINOR_TNDoc", "", True)
            End If

            ' Passing True refreshes the series list for the stored document type without
            ' resetting the series selection.
            ContratDeService_TDoc_Select(pFormUID, True)

            GridHisto_LoadData(pFormUID)

            ' The preview button is hidden when combo 107 has no selection or holds W, and shown
            ' for any other value. ContratDeService_Ventes_Click applies the same test.
            If CType(vForm.Items.Item("107").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing OrElse CType(vForm.Items.Item("107").Specific, SAPbouiCOM.ComboBox).Selected.Value = "W" Then
                vForm.Items.Item("IXVINOR_BPrev").Visible = False
            Else
                vForm.Items.Item("IXVINOR_BPrev").Visible = True
            End If

            ' When CSmodifiables is True, the form is forced back to OK mode after the
            ' programmatic changes above. A failure at this step is only logged, and the refresh
            ' is still complete.
            Try
                If CSmodifiables = True Then vForm.Mode = BoFormMode.fm_OK_MODE
            Catch ex As System.Exception
                SBOTools.AddLog("LocaOne : ContratDeService_RefreshData : Impossible de passer le contrat de service en mode Ok. Mode actuel = " & vForm.Mode.ToString & " : " & ex.Message & "  (Stacktrace=" & ex.StackTrace & ")", 2)
            End Try

        Catch ex As System.Exception

            SBOTools.StatusBarSetText("LocaOne : ContratDeService_RefreshData : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")

        End Try

    End Sub

    ''' <summary>
    ''' Writes the LocaOne values of the displayed row back to the user table. The ContractID
    ''' parameter arrives as XML, and the contract number is taken from it. Nothing is written
    ''' unless the form is in update or add mode. GetByKey decides between Update and Add, and a
    ''' successful write returns the form to OK mode.
    ''' </summary>
    Sub ContratDeService_SaveData(ByVal pFormUID As String, ByVal ContractID As String)
        Dim ReturnValue As Integer
        Dim vData As SAPbouiCOM.DBDataSource
        Dim vForm As SAPbouiCOM.Form = SBOapp.Forms.Item(pFormUID)
        Dim vUdt As UserTable
        Dim vAction As String
        Dim xmlDoc As New XmlDocument

        Try

            'Récupération du n° de contrat
            xmlDoc.InnerXml = ContractID
            ' The // steps in the XPath find ContractID at any depth below a ServiceContractParams
            ' element. For example,
            ' <ServiceContractParams><ContractID>42</ContractID></ServiceContractParams> yields
            ' 42. If the node is absent, reading InnerText throws and the catch below reports the
            ' error.
            ContractID = xmlDoc.SelectSingleNode("//ServiceContractParams//ContractID").InnerText

            If vForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or vForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                vUdt = SBOcomp.UserTables.Item("IXVINOR_ContratService")
                vData = vForm.DataSources.DBDataSources.Item("@IXVINOR_CONTRATSERVICE")

                ' On success, GetByKey also loads the existing row, so that Update changes that
                ' record rather than a new one.
                If vUdt.GetByKey(ContractID) Then
                    vAction = "UPDATE"
                Else
                    vAction = "ADD"
                End If

                vUdt.Code = ContractID
                vUdt.Name = ContractID

                ' Each value comes from the DB data source at its current Offset, which is the row
                ' shown on the form.
                vUdt.UserFields.Fields.Item("U_FrequQte").Value = vData.GetValue("U_FrequQte", vData.Offset)
                vUdt.UserFields.Fields.Item("U_FrequUnite").Value = vData.GetValue("U_FrequUnite", vData.Offset)
                vUdt.UserFields.Fields.Item("U_JourGen").Value = vData.GetValue("U_JourGen", vData.Offset)
                vUdt.UserFields.Fields.Item("U_TypeDoc").Value = vData.GetValue("U_TypeDoc", vData.Offset)
                vUdt.UserFields.Fields.Item("U_Souche").Value = vData.GetValue("U_Souche", vData.Offset)
                ' The quotation number is read from the IXVINOR_TNDoc user data source because the
                ' edit is bound there, not to the table.
                vUdt.UserFields.Fields.Item("U_NumDevis").Value = SBOTools.GetValDataSource(pFormUID, "IXVINOR_TNDoc", True)
                vUdt.UserFields.Fields.Item("U_AlerteTxt").Value = vData.GetValue("U_AlerteTxt", vData.Offset)
                ' The alert date is converted from the form's string into a Date before it is
                ' stored.
                vUdt.UserFields.Fields.Item("U_AlerteDate").Value = SBOTools.DStr2Date(vData.GetValue("U_AlerteDate", vData.Offset))

                If vAction = "UPDATE" Then
                    ReturnValue = vUdt.Update
                Else
                    ReturnValue = vUdt.Add
                End If

                ' Add and Update return 0 on success. Any other value shows the company's last
                ' error description and leaves the form mode unchanged.
                If ReturnValue Then
                    SBOTools.StatusBarSetText("LocaOne : " & SBOcomp.GetLastErrorDescription)
                Else
                    SBOTools.StatusBarSetText("Enregistrement réussi", CType(20, BoMessageTime), BoStatusBarMessageType.smt_Success)
                    vForm.Mode = BoFormMode.fm_OK_MODE
                End If

            End If

        Catch ex As System.Exception
            SBOTools.StatusBarSetText("LocaOne : ContratDeService_SaveData : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")
            SBOapp.MessageBox(ex.Message)
        End Try

    End Sub

    Sub ContratDeService_GotFocus(ByVal pFormUID As String)


    End Sub

    Sub ContratDeService_MatrixVte_Click(ByVal pFormUID As String, ByVal pEvent As ItemEvent)
    End Sub

    Sub ContratDeService_MatrixVte_MouseDown(ByVal pFormUID As String, ByVal pEvent As ItemEvent)

    End Sub

    Sub ContratDeService_MatrixVte_ChooseFromList(ByVal pFormUID As String, ByVal pEvent As ItemEvent)
    End Sub

    ''' <summary>
    ''' Opens the Word template selector for an amendment (Avenant) of this contract. The contract
    ''' must already have a number in item 10; when it does not, a message is shown and nothing
    ''' opens. The selector's shared parameters are reset and set from the customer code in item 2
    ''' and the contract number, and its Load call runs last.
    ''' </summary>
    Sub ContratDeService_GenereWord_Click(ByVal pFormUID As String)

        Try
            Dim Client As EditText = SBOforms.Item(pFormUID).Items.Item("2").Specific
            Dim Contrat As EditText = SBOforms.Item(pFormUID).Items.Item("10").Specific

            If Contrat.Value.ToString.Trim = "" Then
                SBOapp.MessageBox("Le contrat doit d'abord être créé dans la base pour pouvoir générer un document Word.")
                Exit Sub
            End If

            frmSelectionModeleContrat.ResetParam()
            frmSelectionModeleContrat.insID = Nothing
            frmSelectionModeleContrat.CardCode = Client.Value
            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
            frmSelectionModeleContrat.PrefixDoc = "Av_Contrat"
            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle de document Word"
            ' CInt throws on a contract number that is not numeric. In that case the error is
            ' reported on the status bar and the selector is not opened.
            frmSelectionModeleContrat.ContractID = CInt(Contrat.Value)
            Call frmSelectionModeleContrat.frmSelectionModeleContrat_Load(True)

        Catch ex As System.Exception
            SBOTools.StatusBarSetText("Loca-One : ContratDeService_GenereWord_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", , CType(-1, BoStatusBarMessageType))
        End Try
    End Sub

    ''' <summary>
    ''' Switching to pane 8 shows the LocaOne parameter block declared with from_pane and to_pane 8.
    ''' The visibility of the preview button is then set with the same combo-107 test that
    ''' RefreshData uses.
    ''' </summary>
    Sub ContratDeService_Ventes_Click(ByVal pFormUID As String)

        Dim vForm As Form = SBOforms.Item(pFormUID)
        vForm.PaneLevel = 8

        If CType(vForm.Items.Item("107").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing OrElse CType(vForm.Items.Item("107").Specific, SAPbouiCOM.ComboBox).Selected.Value = "W" Then
            vForm.Items.Item("IXVINOR_BPrev").Visible = False
        Else
            vForm.Items.Item("IXVINOR_BPrev").Visible = True
        End If

    End Sub

    Sub ContratDeService_Historique_Click(ByVal pFormUID As String)

        Dim vForm As Form = SBOforms.Item(pFormUID)
        ' Pane 9 holds the history grid created in Load.
        vForm.PaneLevel = 9

    End Sub

    Sub ContratDeService_AjoutLigne_Click(ByVal pFormUID As String)

    End Sub

    Sub ContratDeService_SupprimeLigne_Click(ByVal pFormUID As String)

    End Sub

    ''' <summary>
    ''' Rebuilds the series combo from the document type chosen in IXVINOR_TDoc. The letter is
    ''' mapped to an object code, NNM1 is queried for that object's series, and the combo is
    ''' emptied, given the default entry 0 and then filled with one entry per series found. For
    ''' example, choosing L queries ObjectCode=15 and lists "(souche par défaut)" followed by every
    ''' series returned. Unless pConserveSelect is True, the first entry is selected.
    ''' </summary>
    Sub ContratDeService_TDoc_Select(ByVal pFormUID As String, Optional ByVal pConserveSelect As Boolean = False)
        Try
            Dim vSql As String
            Dim oRs As SAPbobsCOM.Recordset
            Dim ObjectCode As Integer
            Dim cb As SAPbouiCOM.ComboBox
            cb = DirectCast(SBOforms.Item(pFormUID).Items.Item("IXVINOR_TDoc").Specific, SAPbouiCOM.ComboBox)
            Select Case cb.Selected.Value
                'Facture
                Case "F"
                    ObjectCode = 13
                    'Livraison
                Case "L"
                    ObjectCode = 15
                    'Commande
                Case "C"
                    ObjectCode = 17
            End Select

            ' ObjectCode is an Integer, so the SQL text holds only digits after the equals sign.
            vSql = "SELECT Series, SeriesName FROM NNM1 WHERE ObjectCode=" & ObjectCode.ToString

            oRs = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRs.DoQuery(vSql)

            cb = SBOforms.Item(pFormUID).Items.Item("IXVINOR_TSou").Specific
            ' Removing index 0 repeatedly empties the list, whatever its length.
            While cb.ValidValues.Count > 0
                cb.ValidValues.Remove(0, BoSearchKey.psk_Index)
            End While

            ' The default entry is always added first, which the index-0 selection below relies
            ' on.
            cb.ValidValues.Add("0", "(souche par défaut)")

            While Not oRs.EoF
                cb.ValidValues.Add(oRs.Fields.Item("Series").Value.ToString, oRs.Fields.Item("SeriesName").Value.ToString)
                oRs.MoveNext()
            End While

            ' RefreshData passes True so the selection is not reset here, while a user change of
            ' type leaves it False and moves the combo back to the default series.
            If Not pConserveSelect Then
                cb.Select(0, BoSearchKey.psk_Index)
            End If

        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : ContratDeService_TDoc_Select : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")
        End Try

    End Sub

    ''' <summary>
    ''' Copies the chosen quotation into the user data source behind IXVINOR_TNDoc. When the choice
    ''' is cancelled, SelectedObjects is Nothing and nothing is written.
    ''' </summary>
    Sub ChooseFromList(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)

        Try
            If pEvent.ItemUID = "IXVINOR_TNDoc" Then
                ' The event is handled only when IXVINOR_TNDoc is an edit, since the value is
                ' written through its DataBind alias.
                If SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Type = BoFormItemTypes.it_EDIT Then
                    Dim objCFL As IChooseFromListEvent = CType(pEvent, IChooseFromListEvent)
                    ' The alias of the edit's DataBind names the user data source, which Load's
                    ' batch declares as IXVINOR_TNDoc.
                    Dim ceTGC As EditText = SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific
                    If Not objCFL.SelectedObjects Is Nothing Then
                        ' GetValue(1, 0) reads column index 1 of the first selected row.
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(ceTGC.DataBind.Alias).Value = objCFL.SelectedObjects.GetValue(1, 0).ToString
                        ' Setting update mode marks the contract as changed, so SaveData, which
                        ' writes only in update or add mode, stores the new quotation number.
                        SBOforms.Item(pFormUID).Mode = BoFormMode.fm_UPDATE_MODE
                    End If
                End If
            End If
        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : ChooseFromList : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")
        End Try

    End Sub


#End Region

#Region " Modification d'un document standard "

    ''' <summary>
    ''' Opens the form behind menu 2049, switches it to find mode, types the linked document number
    ''' into its item 8 and presses item 1 to run the search. ActiveForm is read right after
    ''' ActivateMenuItem, so the opened form must be the active one at that moment. Freeze holds the
    ''' repaint during these steps and is released both at the end and in the error handler.
    ''' </summary>
    Sub IXVINOR_FNDoc_Click(ByVal pFormUID As String)

        Dim vForm As SAPbouiCOM.Form = Nothing

        Try
            SBOapp.ActivateMenuItem("2049")
            vForm = SBOforms.ActiveForm
            vForm.Freeze(True)
            vForm.Mode = BoFormMode.fm_FIND_MODE
            ' The number is read from the IXVINOR_TNDoc user data source rather than from the
            ' edit, the same way SaveData reads it.
            CType(vForm.Items.Item("8").Specific, SAPbouiCOM.EditText).Value = SBOTools.GetValDataSource(pFormUID, "IXVINOR_TNDoc", True)
            vForm.Items.Item("1").Click(BoCellClickType.ct_Regular)
            vForm.Freeze(False)
        Catch ex As System.Exception
            SBOTools.StatusBarSetText("LocaOne : IXVINOR_FNDoc_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")
            If vForm IsNot Nothing Then vForm.Freeze(False)
        End Try

    End Sub

    'Supprime le contenu de la selection
    Sub IXVINOR_BSDoc_Click(ByVal pFormUID As String)

        Try
            ' The edit is clicked before it is cleared because SendKeys sends the TAB to whatever
            ' control has focus. The TAB then moves focus out of the field once it is empty.
            SBOforms.Item(pFormUID).Items.Item("IXVINOR_TNDoc").Click(BoCellClickType.ct_Regular)
            CType(SBOforms.Item(pFormUID).Items.Item("IXVINOR_TNDoc").Specific, SAPbouiCOM.EditText).Value = ""
            SBOapp.SendKeys("{TAB}")

        Catch ex As System.Exception
            SBOTools.StatusBarSetText("LocaOne : IXVINOR_BSDoc_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")
        End Try

    End Sub

    'Cree un nouveau document à partir du en cours
    Sub IXVINOR_BNDoc_Click(ByVal pFormUID As String)

        ' Opens the same menu-2049 form in add mode and fills it in from the contract. The series
        ' comes from the parameter table, and items 4, 85 and 14 take the values of the contract's
        ' items 2, 7 and 46. Freeze is released at the end and in the error path.
        Dim vForm As SAPbouiCOM.Form = Nothing

        Try
            SBOapp.ActivateMenuItem("2049")
            vForm = SBOforms.ActiveForm
            vForm.Freeze(True)
            vForm.Mode = BoFormMode.fm_ADD_MODE
            ' GetByKey must run before the field read on the next statement, which takes U_Souche
            ' from row 1.
            SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").GetByKey("1")

            ' The series comes from the same parameter as the quotation list filter, so a document
            ' created here can later be picked in IXVINOR_TNDoc.
            Dim UserSerie As String = SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_Souche").Value.ToString

            'Positionnement de la souche sur le document fraichement créé
            CType(vForm.Items.Item("88").Specific, SAPbouiCOM.ComboBox).Select(UserSerie, BoSearchKey.psk_ByValue)

            CType(vForm.Items.Item("4").Specific, SAPbouiCOM.EditText).Value = CType(SBOforms.Item(pFormUID).Items.Item("2").Specific, SAPbouiCOM.EditText).Value
            ' The selected value of combo 7 is looked up by value in combo 85.
            CType(vForm.Items.Item("85").Specific, SAPbouiCOM.ComboBox).Select(CStr(CType(SBOforms.Item(pFormUID).Items.Item("7").Specific, SAPbouiCOM.ComboBox).Selected.Value), BoSearchKey.psk_ByValue)
            CType(vForm.Items.Item("14").Specific, SAPbouiCOM.EditText).Value = CType(SBOforms.Item(pFormUID).Items.Item("46").Specific, SAPbouiCOM.EditText).Value
            vForm.Freeze(False)
        Catch ex As System.Exception
            SBOTools.StatusBarSetText("LocaOne : IXVINOR_BNDoc_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")
            If vForm IsNot Nothing Then vForm.Freeze(False)
        End Try

    End Sub

    'Prévisualise les périodes
    Sub IXVINOR_BPrev_Click(ByVal pFormUID As String)

        ' Checks the generation day and the periodicity, opens the document generation form and
        ' copies the contract's dates and ID into it with all three document types ticked. It then
        ' disables that form's two generate buttons and calls frmGenereDocs.TraiteContrat with the
        ' contract's parameters. An empty generation day, or a periodicity that SBOVal reads as 0,
        ' stops with a message before anything opens. This method has no Try block, so exceptions
        ' return to the event caller.
        Dim MyForm As SAPbouiCOM.Form
        Dim LeParamItems As SAPbouiCOM.Items
        Dim LeDestItems As SAPbouiCOM.Items

        LeParamItems = SBOforms.Item(pFormUID).Items

        If CType(LeParamItems.Item("IXVINOR_TJG").Specific, SAPbouiCOM.EditText).Value = "" Then
            SBOapp.MessageBox("Attention, vous ne pouvez pas prévisualisé les périodes si le jour de génération n'est pas renseigné")
            Exit Sub
        End If

        If SBOTools.SBOVal(CType(LeParamItems.Item("IXVINOR_FQte").Specific, SAPbouiCOM.EditText).Value) = 0 Then
            SBOapp.MessageBox("La périodicité n'est pas correctement renseignée")
            Exit Sub
        End If

        'Recopie des infos dans le formulaire de generation des documents
        MyForm = SBOforms.Item(frmGenereDocs.GenereDocs_Load(True))

        LeDestItems = MyForm.Items
        MyForm.Freeze(True)

        ' The period start and end are copied from items 24 and 23, and the document date range is
        ' cleared.
        LeDestItems.Item("DateDu").Specific.value = LeParamItems.Item("24").Specific.value
        LeDestItems.Item("DateAu").Specific.value = LeParamItems.Item("23").Specific.value
        LeDestItems.Item("DateDocDu").Specific.value = ""
        LeDestItems.Item("DateDocAu").Specific.value = ""
        CType(LeDestItems.Item("cCdes").Specific, SAPbouiCOM.CheckBox).Checked = True
        CType(LeDestItems.Item("cLivr").Specific, SAPbouiCOM.CheckBox).Checked = True
        CType(LeDestItems.Item("cFact").Specific, SAPbouiCOM.CheckBox).Checked = True
        LeDestItems.Item("ContractID").Specific.Value = LeParamItems.Item("10").Specific.value
        MyForm.Freeze(False)

        ' Both generate buttons are disabled, so the form opened by this preview has no generate
        ' action available.
        LeDestItems.Item("bGenererS").Enabled = False
        LeDestItems.Item("bGenerer").Enabled = False

        Dim TypeDoc As String

        ' When no type is selected, an empty document type is passed instead of raising an
        ' exception.
        If CType(LeParamItems.Item("IXVINOR_TDoc").Specific, SAPbouiCOM.ComboBox).Selected IsNot Nothing Then
            TypeDoc = CType(LeParamItems.Item("IXVINOR_TDoc").Specific, SAPbouiCOM.ComboBox).Selected.Value
        Else
            TypeDoc = ""
        End If

        Dim DatedebutAutoFacturation As Date
        ' An empty item 140 falls back to 1 January 1900, which is passed as the start date of
        ' automatic invoicing.
        If LeParamItems.Item("140").Specific.value.ToString <> "" Then
            DatedebutAutoFacturation = SBOTools.DStr2Date(LeParamItems.Item("140").Specific.value)
        Else
            DatedebutAutoFacturation = CDate("01/01/1900")
        End If

        Dim Echeance As String
        ' When no unit is selected, M is used, the same default as for new rows.
        If CType(LeParamItems.Item("IXVINOR_FUnt").Specific, SAPbouiCOM.ComboBox).Selected IsNot Nothing Then
            Echeance = CType(LeParamItems.Item("IXVINOR_FUnt").Specific, SAPbouiCOM.ComboBox).Selected.Value
        Else
            Echeance = "M"
        End If

        ' The arguments are positional: the contract ID, items 2 and 4, the contract's install
        ' location, item 46, the type, the period start and end, the auto-invoicing start, the
        ' quantity, the unit, the generation day and the quotation number. The flag that follows
        ' compares U_IXVINOR_TermEchu with Y on the last form whose type is "-" followed by this
        ' form's TypeEx, the platform's type for a form's user-defined-fields window. The trailing
        ' arguments are constants.
        frmGenereDocs.TraiteContrat(MyForm.UniqueID, _
                        LeParamItems.Item("10").Specific.value, _
                        LeParamItems.Item("2").Specific.value, _
                        LeParamItems.Item("4").Specific.value, _
                        modLocaOne.SBOTools.GetInstallLocationContrat(LeParamItems.Item("10").Specific.value), _
                        LeParamItems.Item("46").Specific.value, _
                        TypeDoc, _
                        SBOTools.DStr2Date(LeParamItems.Item("24").Specific.value), _
                        SBOTools.DStr2Date(LeParamItems.Item("23").Specific.value), _
                        DatedebutAutoFacturation, _
                        LeParamItems.Item("IXVINOR_FQte").Specific.value, _
                        Echeance, _
                        LeParamItems.Item("IXVINOR_TJG").Specific.value, _
                        LeParamItems.Item("IXVINOR_TNDoc").Specific.value, _
                        SBOTools.GetLastFormByType("-" & SBOforms.Item(pFormUID).TypeEx).Items.Item("U_IXVINOR_TermEchu").Specific.Selected.Value = "Y", _
                        True, _
                        Nothing, _
                        #1/1/1899#, _
                        "", _
                        Nothing)

    End Sub

#End Region

End Module
