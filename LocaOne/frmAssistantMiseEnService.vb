' Holds the shared state and the item-event dispatcher for a multi-step SAP Business One assistant
' form. The form's handle, selection SQL fragments, quote matrix column references and price work
' values live in public module fields, so the handler routines can share them across events.
' frmAssistantMiseEnService_ItemEvent examines each UI event by type and item UID and forwards it
' to a dedicated routine. It also handles some events in place: it toggles checkboxes, computes
' net prices in the quote matrix, fills item descriptions from OITM and saves form settings on
' close.
Partial Module frmAssistantMiseEnService

#Region "Déclarations des variables"

    ''' <summary>
    ''' Starts at 3; it is a plain public field, so any routine can change it.
    ''' </summary>
    Public frmAssistantMiseEnService_NbEcran As Integer = 3
    Public frmAssistantMiseEnService_Key As String
    Public frmAssistantMiseEnService_CardCode As String
    Public frmAssistantMiseEnService_TypeDocSource As String
    ''' <summary>
    ''' Starts empty and is set back to empty whenever the selection type combo changes, so a sort
    ''' chosen for one kind of list is not carried into the next query.
    ''' </summary>
    Public frmAssistantMiseEnService_ReqSql_OrderBy As String = ""
    Public frmAssistantMiseEnService_ReqSql_Part1 As String
    Public frmAssistantMiseEnService_ReqSql_Part2 As String
    Public frmAssistantMiseEnService_ReqSql As String


    ''' <summary>
    ''' Private to this module, unlike most fields here, so it can only be read or set through code
    ''' in this module.
    ''' </summary>
    Private frmAssistantMiseEnService_TypeContrat As enTypeContrat

    ''' <summary>
    ''' Created once with the module rather than per form, so its contents last across openings of
    ''' the assistant unless some routine clears it.
    ''' </summary>
    Public frmAssistantMiseEnService_colListeFE As New Collection

    'Éléments de contrôle du formulaire
    Public lNomFiltre As SAPbouiCOM.StaticText
    Public lNomFiltreItem As SAPbouiCOM.Item
    Public tFiltre As SAPbouiCOM.EditText
    Public tFiltreItem As SAPbouiCOM.Item
    Public bActualise As SAPbouiCOM.Item
    Public tInfosItem As SAPbouiCOM.Item
    Public tInfos As SAPbouiCOM.EditText
    Public ZeGrid As SAPbouiCOM.Grid

    ''' <summary>
    ''' Starts False.
    ''' </summary>
    Private frmAssistantMiseEnService_EnCoursSelectModele As Boolean = False

    Public frmAssistantMiseEnService_DevisModele_DocEntry As Integer
    Public frmAssistantMiseEnService_DevisModele_DocNum As Integer
    Public frmAssistantMiseEnService_DevisModele_PeyMethod As String
    ''' <summary>
    ''' These two private flags start False and are not exposed outside the module.
    ''' </summary>
    Private frmAssistantMiseEnService_DevisPreRempli As Boolean = False
    Private frmAssistantMiseEnService_Tab3PreRempli As Boolean = False
    ''' <summary>
    ''' Scratch values shared by the three price branches of the LOST_FOCUS handler, overwritten
    ''' each time a price or discount cell loses focus. They are never cached between rows.
    ''' </summary>
    Public frmAssistantMiseEnService_DevisModel_wRemise As Double
    Public frmAssistantMiseEnService_DevisModel_wPrixBrut As Double
    ''' <summary>
    ''' The matrix and column references below are fetched again from the form on every price edit,
    ''' so they always point at the form that raised the event.
    ''' </summary>
    Public frmAssistantMiseEnService_mDevis As SAPbouiCOM.Matrix
    Public frmAssistantMiseEnService_DevisModel_ColPrixLoc As SAPbouiCOM.Column
    Public frmAssistantMiseEnService_DevisModel_ColRemiseLoc As SAPbouiCOM.Column
    Public frmAssistantMiseEnService_DevisModel_ColPrixNetLoc As SAPbouiCOM.Column
    Public frmAssistantMiseEnService_DevisModel_ColPrixEnt As SAPbouiCOM.Column
    Public frmAssistantMiseEnService_DevisModel_ColRemiseEnt As SAPbouiCOM.Column
    Public frmAssistantMiseEnService_DevisModel_ColPrixNetEnt As SAPbouiCOM.Column
    Public frmAssistantMiseEnService_DevisModel_ColPrixRac As SAPbouiCOM.Column
    Public frmAssistantMiseEnService_DevisModel_ColRemiseRac As SAPbouiCOM.Column
    Public frmAssistantMiseEnService_DevisModel_ColPrixNetRac As SAPbouiCOM.Column
    Public frmAssistantMiseEnService_NumOp As Integer

    ''' <summary>
    ''' Each entry pairs an item UID and a readable label, separated by a colon, for example
    ''' "tNom:Nom de chantier".
    ''' </summary>
    Private frmAssistantMiseEnService_Champs_Obligatoires As String() = New String() {"tDateDeb:Date de Début", "tDateFIN:Date de fin", "cModeleCon:Modèle de contrat", "tFrequQte:Périodicité", "cFrequUnit:Périodicité",
                               "tJourGen:Jour de génération", "cTypeDoc:Type de document", "cSouche:Souche", "cOwner:Gestionnaire", "tNom:Nom de chantier"}

    ''' <summary>
    ''' This variant lists cTermEchu and tCardCode, which the other two lists omit. It leaves out
    ''' the periodicity, generation day and document type fields.
    ''' </summary>
    Private frmAssistantMiseEnService_Champs_Obligatoires_Ponctuelles As String() = New String() {"cTermEchu:Term Echu", "tCardCode:Client", "tDateDeb:Date de Début", "tDateFIN:Date de fin", "cModeleCon:Modèle de contrat",
                               "cSouche:Souche", "cOwner:Gestionnaire", "tNom:Nom de chantier"}

    ''' <summary>
    ''' Has the same entries as frmAssistantMiseEnService_Champs_Obligatoires, kept as a separate
    ''' array.
    ''' </summary>
    Private frmAssistantMiseEnService_Champs_Obligatoires_Entretien As String() = New String() {"tDateDeb:Date de Début", "tDateFIN:Date de fin", "cModeleCon:Modèle de contrat", "tFrequQte:Périodicité", "cFrequUnit:Périodicité",
                               "tJourGen:Jour de génération", "cTypeDoc:Type de document", "cSouche:Souche", "cOwner:Gestionnaire", "tNom:Nom de chantier"}


#End Region

#Region "Item Event"
    ''' <summary>
    ''' Single entry point for the assistant's item events. pFormUID selects the form in SBOforms,
    ''' and each branch looks items up again by UID rather than keeping its own references.
    ''' pBubbleEvent is never set here, so every event continues normally.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Dim Items As SAPbouiCOM.Items

        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                frmAssistantMiseEnService_ChooseFromList(pFormUID, pEvent)
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Select Case pEvent.ItemUID
                    Case "cTypeSelec"
                        ' Clear the sort before reloading so the new selection type starts
                        ' unsorted. This path passes True to LoadSelect, while the filter checkbox
                        ' and refresh button pass False.
                        frmAssistantMiseEnService_ReqSql_OrderBy = ""
                        frmAssistantMiseEnService_LoadSelect(pFormUID, True)

                    Case "cModeleCon"
                        ' A model chosen from the combo passes False. Leaving tDateDeb passes True
                        ' to the same routine.
                        frmAssistantMiseEnService_cModeleCon_ComboSelect(pFormUID, False)

                    Case "cTermEchu"
                        frmAssistantMiseEnService_cTermEchu_ComboSelect(pFormUID)

                    Case "cSouche"
                        frmAssistantMiseEnService_cSouche_ComboSelect(pFormUID, pEvent)

                    Case "cTypeDoc"
                        frmAssistantMiseEnService_cTypeDoc_Select(pFormUID, False)
                    Case "cAdrLiv"
                        frmAssistantMiseEnService_cAdrLiv_ComboSelect(pFormUID)
                    Case "cRIB"
                        frmAssistantMiseEnService_cRIB_ComboSelect(pFormUID)

                End Select

            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID

                    ' Both option buttons share this branch, and only the state of cDosNCmpl
                    ' decides the outcome.
                    Case "cDosCmpl", "cDosNCmpl"
                        ' The two checkboxes become usable only when cDosNCmpl is selected.
                        If CType(SBOforms.Item(pFormUID).Items.Item("cDosNCmpl").Specific, SAPbouiCOM.OptionBtn).Selected Then
                            SBOforms.Item(pFormUID).Items.Item("chAttRef").Enabled = True
                            SBOforms.Item(pFormUID).Items.Item("chAttAutr").Enabled = True
                        Else
                            ' Untick the checkboxes before disabling them, so no hidden tick stays
                            ' behind once they can no longer be edited.
                            CType(SBOforms.Item(pFormUID).Items.Item("chAttRef").Specific, SAPbouiCOM.CheckBox).Checked = False
                            CType(SBOforms.Item(pFormUID).Items.Item("chAttAutr").Specific, SAPbouiCOM.CheckBox).Checked = False
                            SBOforms.Item(pFormUID).Items.Item("chAttRef").Enabled = False
                            SBOforms.Item(pFormUID).Items.Item("chAttAutr").Enabled = False
                        End If
                    Case "cDemande"
                        frmAssistantMiseEnService_cDemande_CheckChanged(pFormUID)
                    Case "cFiltreDem"
                        frmAssistantMiseEnService_LoadSelect(pFormUID, False)
                    Case "bCreerCh"
                        frmAssistantMiseEnService_bCreer_Click(pFormUID)
                    Case "gSelection"
                        frmAssistantMiseEnService_gSelection_ItemPressed(pFormUID, pEvent)
                    Case "bSuivant"
                        frmAssistantMiseEnService_bSuivant_Click(pFormUID)
                    Case "bPrecedent"
                        frmAssistantMiseEnService_bPrecedent_Click(pFormUID)
                    Case "bActualise"
                        frmAssistantMiseEnService_LoadSelect(pFormUID, False)

                    Case "bPrevisu"
                        frmAssistantMiseEnService_bPrevisu_Click(pFormUID)

                    Case "chAttRef"
                        ' Move focus to the other field first, because SAP Business One refuses to
                        ' change Enabled on the item that currently has focus. The linked field's
                        ' enabled state then follows the "AttRefCli" user data source ("Y" enables
                        ' it), and focus returns to that field.
                        SBOforms.Item(pFormUID).ActiveItem = "tAttentAut"
                        SBOforms.Item(pFormUID).Items.Item("cAttentRef").Enabled = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("AttRefCli").ValueEx = "Y"
                        SBOforms.Item(pFormUID).ActiveItem = "cAttentRef"
                    Case "chAttAutr"
                        ' Mirror of chAttRef: park focus on cAttentRef, set tAttentAut from
                        ' "AutreIcplt" = "Y", then move focus back to tAttentAut.
                        SBOforms.Item(pFormUID).ActiveItem = "cAttentRef"
                        SBOforms.Item(pFormUID).Items.Item("tAttentAut").Enabled = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("AutreIcplt").ValueEx = "Y"
                        SBOforms.Item(pFormUID).ActiveItem = "tAttentAut"

                End Select

            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                ' A double-click on the selection grid acts like pressing Next, but only when that
                ' button is enabled. This keeps the grid from skipping a step the button would
                ' block.
                If pEvent.ItemUID = "gSelection" AndAlso SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled Then
                    frmAssistantMiseEnService_bSuivant_Click(pFormUID)
                End If
            Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                Select Case pEvent.ItemUID
                    Case "tNom"
                        ' Leaving the site name field triggers the address fill. The first and
                        ' last arguments are passed as Nothing.
                        frmAssistantMiseEnService_RenseigneAdresse(Nothing, pFormUID, Nothing)

                    Case "tDateDeb"
                        frmAssistantMiseEnService_cModeleCon_ComboSelect(pFormUID, True)
                    Case "mDevis"
                        ' Captured once here and reused by DoSum and CalcTotalDoc in each price
                        ' branch below.
                        Items = SBOforms.Item(pFormUID).Items
                        Select Case pEvent.ColUID
                            ' Rental columns: net price = gross − gross × discount / 100 for the
                            ' edited row. A zero discount copies the gross straight across. For
                            ' example, 200 with 15 gives 200 − 30 = 170.
                            Case "PrixLoc", "RemiseLoc"
                                frmAssistantMiseEnService_mDevis = SBOforms.Item(pFormUID).Items.Item("mDevis").Specific
                                frmAssistantMiseEnService_DevisModel_ColPrixLoc = frmAssistantMiseEnService_mDevis.Columns.Item("PrixLoc")
                                frmAssistantMiseEnService_DevisModel_ColRemiseLoc = frmAssistantMiseEnService_mDevis.Columns.Item("RemiseLoc")
                                frmAssistantMiseEnService_DevisModel_ColPrixNetLoc = frmAssistantMiseEnService_mDevis.Columns.Item("PrixNetLoc")
                                frmAssistantMiseEnService_DevisModel_wPrixBrut = LorriNo.SBOTools.SBOVal(CType(frmAssistantMiseEnService_DevisModel_ColPrixLoc.Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value)
                                frmAssistantMiseEnService_DevisModel_wRemise = LorriNo.SBOTools.SBOVal(CType(frmAssistantMiseEnService_DevisModel_ColRemiseLoc.Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value)
                                If frmAssistantMiseEnService_DevisModel_wRemise = 0 Then
                                    CType(frmAssistantMiseEnService_DevisModel_ColPrixNetLoc.Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value = LorriNo.SBOTools.SBOStr(frmAssistantMiseEnService_DevisModel_wPrixBrut)
                                Else
                                    CType(frmAssistantMiseEnService_DevisModel_ColPrixNetLoc.Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value = LorriNo.SBOTools.SBOStr(frmAssistantMiseEnService_DevisModel_wPrixBrut - (frmAssistantMiseEnService_DevisModel_wPrixBrut * frmAssistantMiseEnService_DevisModel_wRemise / 100))
                                End If
                                ' The order matters: the net cell is written first so DoSum
                                ' includes it in the column total. CalcTotalDoc then runs after
                                ' the section total has been refreshed, and Update redraws the
                                ' form.
                                frmAssistantMiseEnService_DoSum(CType(Items.Item("mDevis").Specific, SAPbouiCOM.Matrix).Columns.Item("PrixNetLoc"), CType(Items.Item("tTotalLoc").Specific, SAPbouiCOM.EditText))
                                frmAssistantMiseEnService_CalcTotalDoc(Items)
                                SBOforms.Item(pFormUID).Update()
                            ' Maintenance columns use the same formula, without the zero-discount
                            ' shortcut. A discount of 0 still yields the gross price, since 120 −
                            ' 120 × 0 / 100 = 120.
                            Case "PrixEnt", "RemiseEnt"
                                frmAssistantMiseEnService_mDevis = SBOforms.Item(pFormUID).Items.Item("mDevis").Specific
                                frmAssistantMiseEnService_DevisModel_ColPrixEnt = frmAssistantMiseEnService_mDevis.Columns.Item("PrixEnt")
                                frmAssistantMiseEnService_DevisModel_ColRemiseEnt = frmAssistantMiseEnService_mDevis.Columns.Item("RemiseEnt")
                                frmAssistantMiseEnService_DevisModel_ColPrixNetEnt = frmAssistantMiseEnService_mDevis.Columns.Item("PrixNetEnt")
                                frmAssistantMiseEnService_DevisModel_wPrixBrut = LorriNo.SBOTools.SBOVal(CType(frmAssistantMiseEnService_DevisModel_ColPrixEnt.Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value)
                                frmAssistantMiseEnService_DevisModel_wRemise = LorriNo.SBOTools.SBOVal(CType(frmAssistantMiseEnService_DevisModel_ColRemiseEnt.Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value)
                                CType(frmAssistantMiseEnService_DevisModel_ColPrixNetEnt.Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value = LorriNo.SBOTools.SBOStr(frmAssistantMiseEnService_DevisModel_wPrixBrut - (frmAssistantMiseEnService_DevisModel_wPrixBrut * frmAssistantMiseEnService_DevisModel_wRemise / 100))
                                ' Maintenance net prices are totalled into tTotalEnt before the
                                ' document total is recalculated.
                                frmAssistantMiseEnService_DoSum(CType(Items.Item("mDevis").Specific, SAPbouiCOM.Matrix).Columns.Item("PrixNetEnt"), CType(Items.Item("tTotalEnt").Specific, SAPbouiCOM.EditText))
                                frmAssistantMiseEnService_CalcTotalDoc(Items)
                                SBOforms.Item(pFormUID).Update()
                            ' The third column family follows the same formula and steps, and its
                            ' net column is summed into tTotalRA.
                            Case "PrixRac", "RemiseRac"
                                frmAssistantMiseEnService_mDevis = SBOforms.Item(pFormUID).Items.Item("mDevis").Specific
                                frmAssistantMiseEnService_DevisModel_ColPrixRac = frmAssistantMiseEnService_mDevis.Columns.Item("PrixRac")
                                frmAssistantMiseEnService_DevisModel_ColRemiseRac = frmAssistantMiseEnService_mDevis.Columns.Item("RemiseRac")
                                frmAssistantMiseEnService_DevisModel_ColPrixNetRac = frmAssistantMiseEnService_mDevis.Columns.Item("PrixNetRac")
                                frmAssistantMiseEnService_DevisModel_wPrixBrut = LorriNo.SBOTools.SBOVal(CType(frmAssistantMiseEnService_DevisModel_ColPrixRac.Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value)
                                frmAssistantMiseEnService_DevisModel_wRemise = LorriNo.SBOTools.SBOVal(CType(frmAssistantMiseEnService_DevisModel_ColRemiseRac.Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value)
                                CType(frmAssistantMiseEnService_DevisModel_ColPrixNetRac.Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value = LorriNo.SBOTools.SBOStr(frmAssistantMiseEnService_DevisModel_wPrixBrut - (frmAssistantMiseEnService_DevisModel_wPrixBrut * frmAssistantMiseEnService_DevisModel_wRemise / 100))
                                frmAssistantMiseEnService_DoSum(CType(Items.Item("mDevis").Specific, SAPbouiCOM.Matrix).Columns.Item("PrixNetRac"), CType(Items.Item("tTotalRA").Specific, SAPbouiCOM.EditText))
                                frmAssistantMiseEnService_CalcTotalDoc(Items)
                                SBOforms.Item(pFormUID).Update()
                        End Select
                End Select

            ' VALIDATE on the quote matrix's item code columns fills the matching description
            ' column of the same row.
            Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                Select Case pEvent.ItemUID
                    Case "mDevis"
                        Select Case pEvent.ColUID
                            Case "ArticleLoc"
                                ' The value is read through the late-bound Specific object, so the
                                ' cell is not cast to EditText.
                                Dim ArtLoc As String = CType(SBOforms.Item(pFormUID).Items.Item("mDevis").Specific, SAPbouiCOM.Matrix).Columns.Item("ArticleLoc").Cells.Item(pEvent.Row).Specific.Value

                                ' The item name for the typed code is read from OITM. The code
                                ' passes through StrClean before it goes into the query text, and
                                ' whatever GetSelect returns is written into DesArtLoc.
                                CType(SBOforms.Item(pFormUID).Items.Item("mDevis").Specific, SAPbouiCOM.Matrix).Columns.Item("DesArtLoc").Cells.Item(pEvent.Row).Specific.Value = LorriNo.SBOTools.GetSelect("SELECT ItemName FROM OITM WHERE ItemCode='" & ObsaTix.Objets.StrClean(ArtLoc) & "'")

                            ' The maintenance item column gets the same lookup, written into
                            ' DesArtEnt. Other matrix columns have no VALIDATE handling here.
                            Case "ArticleEnt"
                                Dim ArtEnt As String = CType(SBOforms.Item(pFormUID).Items.Item("mDevis").Specific, SAPbouiCOM.Matrix).Columns.Item("ArticleEnt").Cells.Item(pEvent.Row).Specific.Value

                                CType(SBOforms.Item(pFormUID).Items.Item("mDevis").Specific, SAPbouiCOM.Matrix).Columns.Item("DesArtEnt").Cells.Item(pEvent.Row).Specific.Value = LorriNo.SBOTools.GetSelect("SELECT ItemName FROM OITM WHERE ItemCode='" & ObsaTix.Objets.StrClean(ArtEnt) & "'")

                        End Select
                End Select

            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' When the form closes, its settings are stored under "LocaOne" for this form UID,
                ' with the flags True and False.
                LorriNo.SBOTools.FormSaveSettings("LocaOne", pFormUID, True, False)
        End Select
    End Sub

#End Region

End Module
