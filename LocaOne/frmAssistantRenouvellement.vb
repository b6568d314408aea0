' Holds the shared state and central event dispatcher for a multi-screen contract renewal wizard
' built on the SAP Business One UI API. Public module-level fields keep references to the wizard's
' controls, its SQL query and sort clause, the chosen quote model and the price columns of its
' "mDevis" matrix, so every handler reads the same values between events. The ItemEvent routine
' routes each form event, by event type and then by item or column UID, to a dedicated handler. It
' also recalculates net prices in the matrix when a price or discount cell loses focus, and saves
' the form layout when the form closes.
Imports SAPbouiCOM
Imports LorriNo
Imports LorriNo.SBOTools

Partial Module frmAssistantRenouvellement
    Public frmAssistantRenouvellement_NbEcran As Integer = 5
    Public frmAssistantRenouvellement_ReqSql As String
    ''' <summary>
    ''' Starts empty; the dispatcher clears it whenever the "cTypeSelec" combo changes, so a sort
    ''' chosen for one selection type is not reapplied to the next.
    ''' </summary>
    Public frmAssistantRenouvellement_ReqSql_OrderBy As String = ""
    Public frmAssistantRenouvellement_Key As String
    Private frmAssistantRenouvellement_TypeContrat As enTypeContrat
    Public frmAssistantRenouvellement_CardCode As String
    Public frmAssistantRenouvellement_TypeDocSource As String
    ''' <summary>
    ''' These control references are module-level, so they outlive a single event and are shared by
    ''' every handler that works on the wizard form.
    ''' </summary>
    Public lNomFiltre As StaticText
    Public lNomFiltreItem As Item
    Public tFiltre As EditText
    Public tFiltreItem As Item
    Public bActualise As Item
    Public tInfosItem As Item
    Public tInfos As EditText
    Public ZeGrid As Grid


    '--------------------------------------------------------------------------------------------------------------------------------------
    'Variables globales
    '--------------------------------------------------------------------------------------------------------------------------------------
    Public frmAssistantRenouvellement_DevisModele_DocEntry As Integer
    Public frmAssistantRenouvellement_DevisModele_DocNum As Integer
    ''' <summary>
    ''' Scratch values for the net price recalculation; each lost-focus event on a price or discount
    ''' cell overwrites both, so afterwards they hold only the last row edited.
    ''' </summary>
    Public frmAssistantRenouvellement_DevisModel_wRemise As Double
    Public frmAssistantRenouvellement_DevisModel_wPrixBrut As Double
    ''' <summary>
    ''' The matrix and the nine column references are fetched again from the form on every relevant
    ''' lost-focus event, so they always point at the current "mDevis" item.
    ''' </summary>
    Public frmAssistantRenouvellement_mDevis As Matrix
    Public frmAssistantRenouvellement_DevisModel_ColPrixLoc As Column
    Public frmAssistantRenouvellement_DevisModel_ColRemiseLoc As Column
    Public frmAssistantRenouvellement_DevisModel_ColPrixNetLoc As Column
    Public frmAssistantRenouvellement_DevisModel_ColPrixEnt As Column
    Public frmAssistantRenouvellement_DevisModel_ColRemiseEnt As Column
    Public frmAssistantRenouvellement_DevisModel_ColPrixNetEnt As Column
    Public frmAssistantRenouvellement_DevisModel_ColPrixRac As Column
    Public frmAssistantRenouvellement_DevisModel_ColRemiseRac As Column
    Public frmAssistantRenouvellement_DevisModel_ColPrixNetRac As Column
    Public frmAssistantRenouvellement_AncienSuiviRen As String
    Public frmAssistantRenouvellement_NumOp As Integer

    Dim frmAssistantRenouvellement_EnCoursSelectModele As Boolean = False
    Dim frmAssistantRenouvellement_DevisPreRempli As Boolean = False

    ''' <summary>
    ''' Each entry has the form "itemUID:label", split on the colon; the label is the French caption
    ''' of the field.
    ''' </summary>
    Dim frmAssistantRenouvellement_Champs_Obligatoires() As String = _
            {"tDateDeb:Date de Début", "tDateFIN:Date de fin", "cModeleCon:Modèle de contrat", "tFrequQte:Périodicité", _
            "cFrequUnit:Périodicité", "tJourGen:Jour de génération", "cTypeDoc:Type de document", "cSouche:Souche", _
            "cOwner:Gestionnaire", "tNom:Nom de chantier"}

    ''' <summary>
    ''' For one-off contracts the list adds the end-term combo and the customer field, and drops
    ''' periodicity, generation day and document type.
    ''' </summary>
    Dim frmAssistantRenouvellement_Champs_Obligatoires_Ponctuelles() As String = _
        {"cTermEchu:Term Echu", "tCardCode:Client", "tDateDeb:Date de Début", "tDateFIN:Date de fin", "cModeleCon:Modèle de contrat", "cSouche:Souche", _
        "cOwner:Gestionnaire", "tNom:Nom de chantier"}

    ''' <summary>
    ''' Holds the same ten fields, in the same order, as the general required-field list.
    ''' </summary>
    Dim frmAssistantRenouvellement_Champs_Obligatoires_Entretien() As String = _
        {"tDateDeb:Date de Début", "tDateFIN:Date de fin", "cModeleCon:Modèle de contrat", "tFrequQte:Périodicité", _
        "cFrequUnit:Périodicité", "tJourGen:Jour de génération", "cTypeDoc:Type de document", "cSouche:Souche", _
        "cOwner:Gestionnaire", "tNom:Nom de chantier"}

    '--------------------------------------------------------------------------------------------------------------------------------------
    'Routine principale pour l'assistant de renouvellement de contrat
    '--------------------------------------------------------------------------------------------------------------------------------------
    Public Sub frmAssistantRenouvellement_ItemEvent(ByVal pFormUID As String, ByRef pEvent As ItemEvent, ByRef pBubbleEvent As Boolean)

        ' Event types not listed here pass through with no action, and pBubbleEvent is only handed
        ' on to the ChooseFromList handler, so no other branch cancels the event.
        Select Case pEvent.EventType
            Case BoEventTypes.et_CHOOSE_FROM_LIST
                Call frmAssistantRenouvellement_ChooseFromList(pFormUID, pEvent, pBubbleEvent)
            Case BoEventTypes.et_COMBO_SELECT
                Select Case pEvent.ItemUID
                    Case "cTypeSelec"
                        ' The sort clause must be cleared before the reload so that LoadTab2
                        ' builds its query without the previous ordering.
                        frmAssistantRenouvellement_ReqSql_OrderBy = ""
                        ' This call passes True, while the refresh button calls the same loader
                        ' with False.
                        frmAssistantRenouvellement_LoadTab2(pFormUID, True)

                    Case "cModeleCon"
                        Call frmAssistantRenouvellement_cModeleCon_ComboSelect(pFormUID)

                    Case "cTermEchu"
                        Call frmAssistantRenouvellement_cTermEchu_ComboSelect(pFormUID)

                    Case "cSouche"
                        Call frmAssistantRenouvellement_cSouche_ComboSelect(pFormUID, pEvent)

                    Case "cTypeDoc"
                        ' The handler is called with False and Nothing here.
                        Call frmAssistantRenouvellement_cTypeDoc_Select(pFormUID, False, Nothing)

                    Case "cAdrLiv"
                        Call frmAssistantRenouvellement_cAdrLiv_ComboSelect(pFormUID)

                    Case "cRIB"
                        Call frmAssistantRenouvellement_cRIB_ComboSelect(pFormUID)
                End Select
            Case BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "bCreerCh"
                        Call frmAssistantRenouvellement_bCreer_Click(pFormUID)
                    Case "gSelection"
                        Call frmAssistantRenouvellement_gSelection_ItemPressed(pFormUID, pEvent)
                    Case "gSelCTR"
                        ' Clicks on the row header column are ignored, so they neither select rows
                        ' nor reload the grid.
                        If pEvent.ColUID = "RowsHeader" Then
                            Exit Sub
                        End If
                        ' A row of -1 marks a click on a column header; the clicked column UID is
                        ' passed to LoadTab1 and no row selection takes place.
                        If pEvent.Row = -1 Then
                            Call frmAssistantRenouvellement_LoadTab1(pFormUID, pEvent.ColUID)
                            Exit Sub
                        End If
                        ' After the selection is applied, Next is enabled only if at least one row
                        ' is selected. With no selection the wizard cannot move on from this grid.
                        SBOTools.SelectGridRow(SBOforms.Item(pFormUID).Items.Item("gSelCTR").Specific, pEvent)
                        If SBOforms.Item(pFormUID).Items.Item("gSelCTR").Specific.Rows.SelectedRows.Count > 0 Then
                            SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
                        Else
                            SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
                        End If
                    Case "bSuivant"
                        Call frmAssistantRenouvellement_bSuivant_Click(pFormUID)
                    Case "bPrecedent"
                        Call frmAssistantRenouvellement_bPrecedent_Click(pFormUID)
                    Case "bActualise"
                        Call frmAssistantRenouvellement_LoadTab2(pFormUID, False)
                    Case "bPrevisu"
                        Call frmAssistantRenouvellement_bPrevisu_Click(pFormUID)
                End Select
            Case BoEventTypes.et_DOUBLE_CLICK
                ' A double-click on either grid acts as Next, but only when Next is already
                ' enabled, so it cannot bypass the selection rule above.
                If pEvent.ItemUID = "gSelection" OrElse pEvent.ItemUID = "gSelCTR" Then
                    If SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled Then
                        Call frmAssistantRenouvellement_bSuivant_Click(pFormUID)
                    End If
                End If

            Case BoEventTypes.et_LOST_FOCUS
                Select Case pEvent.ItemUID
                    Case "tNom"
                        ' Leaving the site-name field triggers the address fill, with Nothing
                        ' passed as the first and third arguments.
                        Call frmAssistantRenouvellement_RenseigneAdresse(Nothing, pFormUID, Nothing)
                    Case "tDateDeb"
                        ' The start date and the duration share one end-date routine; the Boolean
                        ' tells it which field was edited (False for the start date, True for the
                        ' duration).
                        Call frmAssistantRenouvellement_RecalculDateFin(pFormUID, False)
                    Case "tDuree"
                        Call frmAssistantRenouvellement_RecalculDateFin(pFormUID, True)
                    Case "mDevis"
                        Select Case pEvent.ColUID
                            ' Net = gross - gross * discount / 100, read from the edited row. For
                            ' example, a gross of 200 with a discount of 15 gives 200 - 30 = 170.
                            ' In this branch a discount of 0 copies the gross unchanged, which is
                            ' the same value the formula gives.
                            Case "PrixLoc", "RemiseLoc"
                                frmAssistantRenouvellement_mDevis = SBOforms.Item(pFormUID).Items.Item("mDevis").Specific
                                frmAssistantRenouvellement_DevisModel_ColPrixLoc = frmAssistantRenouvellement_mDevis.Columns.Item("PrixLoc")
                                frmAssistantRenouvellement_DevisModel_ColRemiseLoc = frmAssistantRenouvellement_mDevis.Columns.Item("RemiseLoc")
                                frmAssistantRenouvellement_DevisModel_ColPrixNetLoc = frmAssistantRenouvellement_mDevis.Columns.Item("PrixNetLoc")
                                ' Modif des Prix Brut et Remise
                                frmAssistantRenouvellement_DevisModel_wPrixBrut = SBOVal(CType(frmAssistantRenouvellement_DevisModel_ColPrixLoc.Cells.Item(pEvent.Row).Specific, EditText).Value)
                                frmAssistantRenouvellement_DevisModel_wRemise = SBOVal(CType(frmAssistantRenouvellement_DevisModel_ColRemiseLoc.Cells.Item(pEvent.Row).Specific, EditText).Value)
                                If frmAssistantRenouvellement_DevisModel_wRemise = 0 Then
                                    CType(frmAssistantRenouvellement_DevisModel_ColPrixNetLoc.Cells.Item(pEvent.Row).Specific, EditText).value = SBOStr(frmAssistantRenouvellement_DevisModel_wPrixBrut)
                                Else
                                    CType(frmAssistantRenouvellement_DevisModel_ColPrixNetLoc.Cells.Item(pEvent.Row).Specific, EditText).value = SBOStr(frmAssistantRenouvellement_DevisModel_wPrixBrut - frmAssistantRenouvellement_DevisModel_wPrixBrut * frmAssistantRenouvellement_DevisModel_wRemise / 100)
                                End If
                                ' Updating the form makes the recalculated net cell display at
                                ' once.
                                SBOforms.Item(pFormUID).Update()

                            ' Same calculation for the second price group, without a zero-discount
                            ' shortcut: a discount of 0 leaves the net equal to the gross, and a
                            ' discount of 100 gives 0.
                            Case "PrixEnt", "RemiseEnt"
                                frmAssistantRenouvellement_mDevis = SBOforms.Item(pFormUID).Items.Item("mDevis").Specific
                                frmAssistantRenouvellement_DevisModel_ColPrixEnt = frmAssistantRenouvellement_mDevis.Columns.Item("PrixEnt")
                                frmAssistantRenouvellement_DevisModel_ColRemiseEnt = frmAssistantRenouvellement_mDevis.Columns.Item("RemiseEnt")
                                frmAssistantRenouvellement_DevisModel_ColPrixNetEnt = frmAssistantRenouvellement_mDevis.Columns.Item("PrixNetEnt")
                                frmAssistantRenouvellement_DevisModel_wPrixBrut = SBOVal(CType(frmAssistantRenouvellement_DevisModel_ColPrixEnt.Cells.Item(pEvent.Row).Specific, EditText).Value)
                                frmAssistantRenouvellement_DevisModel_wRemise = SBOVal(CType(frmAssistantRenouvellement_DevisModel_ColRemiseEnt.Cells.Item(pEvent.Row).Specific, EditText).Value)

                                CType(frmAssistantRenouvellement_DevisModel_ColPrixNetEnt.Cells.Item(pEvent.Row).Specific, EditText).Value = SBOStr(frmAssistantRenouvellement_DevisModel_wPrixBrut - frmAssistantRenouvellement_DevisModel_wPrixBrut * frmAssistantRenouvellement_DevisModel_wRemise / 100)
                                SBOforms.Item(pFormUID).Update()

                            ' Same calculation for the third price group; each branch writes only
                            ' the net column of its own group on the edited row.
                            Case "PrixRac", "RemiseRac"
                                frmAssistantRenouvellement_mDevis = SBOforms.Item(pFormUID).Items.Item("mDevis").Specific
                                frmAssistantRenouvellement_DevisModel_ColPrixRac = frmAssistantRenouvellement_mDevis.Columns.Item("PrixRac")
                                frmAssistantRenouvellement_DevisModel_ColRemiseRac = frmAssistantRenouvellement_mDevis.Columns.Item("RemiseRac")
                                frmAssistantRenouvellement_DevisModel_ColPrixNetRac = frmAssistantRenouvellement_mDevis.Columns.Item("PrixNetRac")
                                ' Modif des Prix Brut et Remise
                                frmAssistantRenouvellement_DevisModel_wPrixBrut = SBOVal(CType(frmAssistantRenouvellement_DevisModel_ColPrixRac.Cells.Item(pEvent.Row).Specific, EditText).Value)
                                frmAssistantRenouvellement_DevisModel_wRemise = SBOVal(CType(frmAssistantRenouvellement_DevisModel_ColRemiseRac.Cells.Item(pEvent.Row).Specific, EditText).Value)
                                CType(frmAssistantRenouvellement_DevisModel_ColPrixNetRac.Cells.Item(pEvent.Row).Specific, EditText).Value = SBOStr(frmAssistantRenouvellement_DevisModel_wPrixBrut - frmAssistantRenouvellement_DevisModel_wPrixBrut * frmAssistantRenouvellement_DevisModel_wRemise / 100)
                                SBOforms.Item(pFormUID).Update()
                        End Select
                End Select
            ' The form settings are saved under "LocaOne" on close, with True and False as the two
            ' flags.
            Case BoEventTypes.et_FORM_CLOSE
                Call FormSaveSettings("LocaOne", pFormUID, True, False)
        End Select
    End Sub
#Region "FE multi-source"
    ''' <summary>
    ''' Created once when the module loads; being module-level, it persists across events and across
    ''' repeated openings of the form.
    ''' </summary>
    Public frmAssistantRenouvellement_colListeFE As New Collection
#End Region

End Module
