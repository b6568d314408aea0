' Sets up and drives a renewal wizard form in the SAP Business One client.
' frmAssistantRenouvellement_Load checks a required parameter, builds a form with its own UID from
' an .srf template, fills its combo boxes and shapes its layout by contract type and by the
' pRenewDEAL flag. It also stores item and grid references in module-level variables for other
' handlers to use. frmAssistantRenouvellement_gSelection_ItemPressed then handles clicks on the
' selection grid: header clicks re-sort it, and row clicks record the chosen source document in
' module-level state before the Next button is enabled.
Imports LorriNo

Partial Module frmAssistantRenouvellement
    'La Demande de Renouvellement A Partir Des FE
    'LEs Nomenclatures

    Public IXVINOR_FAssREN_Count As Integer

#Region "Objets Recherche"
    'Recherche 
  
#End Region

    'ACTUALISER
#Region "Bouton ACTUALISER"
#End Region

#Region "Infos Contact"
#End Region

    'Pour l'affichage de la matrice "Sélection"

    'Pour savoir si création de devis ou contrat

    ''Pour les ecrans

    Public Sub frmAssistantRenouvellement_Load(Optional ByVal pTypeContrat As LocaOne.modLocaOne.enTypeContrat = LocaOne.modLocaOne.enTypeContrat.LocationLongueDuree, Optional ByVal pRenewDEAL As Boolean = False)
        Dim lXmlDoc As New Xml.XmlDocument
        Dim lFormUID As String
        Dim lform As SAPbouiCOM.Form
        Dim lcombo As SAPbouiCOM.ComboBox

        ' Any failure from here on goes to the status bar and leaves the form set up only as far
        ' as it got.
        Try

            'on récupère le groupe utilisé pour la recherche
            CType(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params"), SAPbobsCOM.UserTable).GetByKey("1")
            ' Reads the record with key "1" from the parameters user table. A zero group means it
            ' is unset, so the wizard stops before the counter goes up or any form is built.
            If CType(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params"), SAPbobsCOM.UserTable).UserFields.Fields.Item("U_GrpDelnk").Value = 0 Then
                SBOapp.MessageBox("Le paramètre obligatoire ""Groupe utilisé pour delink"" n'est pas renseigné. Exécution de l'assistant impossible.", , "Ok")
                Exit Sub
            End If

            ' Copied into a shared field of the library so that other code can read the group.
            LorriNo.SBOTools.oItemGroupsDeLink = CType(CType(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params"), SAPbobsCOM.UserTable).UserFields.Fields.Item("U_GrpDelnk").Value, Integer)


            ' The UID is built before the counter goes up, so every open gets its own form UID.
            ' The third open, for example, gets "IXVINOR_FAsREN2".
            lFormUID = "IXVINOR_FAsREN" & IXVINOR_FAssREN_Count.ToString
            IXVINOR_FAssREN_Count += 1

            ' The template's image paths are rewritten to point under AppPath, and its form UID is
            ' replaced, before the form is created.
            lXmlDoc.Load(AppPath & "frmAssREN.srf")
            lXmlDoc.InnerXml = lXmlDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
            lXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = lFormUID

            'Selon Type
            Dim lTypeContrat As enTypeContrat = pTypeContrat

            ' Number of wizard screens.
            frmAssistantRenouvellement_NbEcran = 5


            ' A commitment renewal reuses the same template but gets its own form type and title.
            If pRenewDEAL = True Then
                lXmlDoc.SelectSingleNode("/Application/forms/action/form/@FormType").Value = "IXVINOR_FAssREND"
                lXmlDoc.SelectSingleNode("/Application/forms/action/form/@title").Value = "Renouvellement matériel engagé"
                frmAssistantRenouvellement_NbEcran = 5
            End If


            lform = SBOTools.LoadFormWithSettings("LocaOne", lXmlDoc)

            'Ajout Combo TypeSelec
            lcombo = CType(lform.Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox)

            ' Which source types the wizard offers depends on the contract type. "E" is always
            ' added. For example, a short-term contract with no commitment renewal gets only "E",
            ' which is then forced and locked further down.
            If pTypeContrat = enTypeContrat.LocationLongueDuree Then
                lcombo.ValidValues.Add("L", "Bon de Livraison")
            End If

            If pTypeContrat = enTypeContrat.Entretien OrElse pRenewDEAL = True Then
                lcombo.ValidValues.Add("C", "Contrat de Service")
            End If

            lcombo.ValidValues.Add("E", "Fiche Equipement")

            'Frequence facturation - FrequentUnit
            lcombo = CType(lform.Items.Item("cFrequUnit").Specific, SAPbouiCOM.ComboBox)
            ' Billing frequency units: days, weeks, months and years.
            lcombo.ValidValues.Add("J", "Jour(s)")
            lcombo.ValidValues.Add("S", "Semaine(s)")
            lcombo.ValidValues.Add("M", "Mois(s)")
            lcombo.ValidValues.Add("A", "An(s)")


            'Type doc auto
            lcombo = CType(lform.Items.Item("cTypeDoc").Specific, SAPbouiCOM.ComboBox)
            lcombo.ValidValues.Add("C", "Commande")
            lcombo.ValidValues.Add("L", "Livraison")
            lcombo.ValidValues.Add("F", "Facture")

            'Autorisation Choix Echu
            lcombo = CType(lform.Items.Item("cTermEchu").Specific, SAPbouiCOM.ComboBox)
            ' Allowing past-due terms defaults to "N".
            lcombo.ValidValues.Add("Y", "Oui")
            lcombo.ValidValues.Add("N", "Non")
            lcombo.SelectExclusive("N", SAPbouiCOM.BoSearchKey.psk_ByValue)

            'Types Engagement
            If pRenewDEAL = True Then
                ' Commitment types are loaded only for a commitment renewal, and that combo and
                ' item "90" are shown only in that case.
                lcombo = CType(lform.Items.Item("cTypeEng").Specific, SAPbouiCOM.ComboBox)
                SBOTools.UI.ComboBox.LoadValidValuesByInLine(lcombo, _
                                                        "Select Code, Name from [@IXVINOR_DEALFE]", False)

                lcombo.ExpandType = SAPbouiCOM.BoExpandType.et_ValueDescription
                ' Defaults the commitment type to the first row of @IXVINOR_DEALFE. If that table
                ' is empty, Item(0) fails and the catch skips the rest of the setup.
                lform.DataSources.UserDataSources.Item("TypeEng").ValueEx = lcombo.ValidValues.Item(0).Value
                lform.Items.Item("cTypeEng").Visible = True
                lform.Items.Item("90").Visible = True
            End If

            frmAssistantRenouvellement_LoadTab1(lFormUID, "Contrat")

            ' The start date defaults to today, written as day, month, then four-digit year with
            ' no separators.
            lform.DataSources.UserDataSources.Item("DateMES").Value = Format(Now, "ddMMyyyy")

            frmAssistantRenouvellement_LoadModeles(lFormUID)
            frmAssistantRenouvellement_LoadUsers(lFormUID)

            'Suivant Perdu
            lform.Items.Item("bSuivant").Enabled = False
            lform.Items.Item("bPrecedent").Enabled = False

            'Désactivation des champs adresse dans le renouvellement
            lform.Items.Item("tAdr1").Enabled = False
            lform.Items.Item("tAdr2").Enabled = False
            lform.Items.Item("tAdr3").Enabled = False
            lform.Items.Item("tCP").Enabled = False
            lform.Items.Item("tVille").Enabled = False

            ' These references are held in module-level variables so that other handlers of this
            ' form can use them without looking the items up again.
            lNomFiltreItem = lform.Items.Item("lNomFiltre")
            lNomFiltre = CType(lNomFiltreItem.Specific, SAPbouiCOM.StaticText)
            tFiltreItem = lform.Items.Item("tFiltre")
            tFiltre = CType(tFiltreItem.Specific, SAPbouiCOM.EditText)

            ' The module-level grid is set to single selection. The click handler works on its own
            ' local grid variable.
            ZeGrid = CType(lform.Items.Item("gSelection").Specific, SAPbouiCOM.Grid)
            ZeGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single

            tInfosItem = lform.Items.Item("tInfos")
            tInfos = CType(tInfosItem.Specific, SAPbouiCOM.EditText)

            bActualise = lform.Items.Item("bActualise")


            'MARCHE
            SBOTools.UI.ComboBox.LoadValidValuesByInLine(CType(lform.Items.Item("cMarche").Specific, SAPbouiCOM.ComboBox), "Select Code, Name from [@MARCHE] union " & _
                                                         "SELECT '' , 'Aucun' ", False)

            'Selon Type
            Select Case pTypeContrat
                ' Long-term rental and maintenance keep the template layout unchanged.
                Case enTypeContrat.LocationLongueDuree,
                     enTypeContrat.Entretien

                ' Short-term rental enables the end date and moves the billing and alert fields so
                ' that they first appear on pane 3. The request field and its combo are kept to
                ' pane 1 only.
                Case enTypeContrat.LocationCourteDuree

                    'Date de fin visible pour Contrat de location courte durée
                    lform.Items.Item("tDateFIN").Enabled = True

                    lform.Items.Item("30").FromPane = 3

                    lform.Items.Item("37").FromPane = 3
                    lform.Items.Item("39").FromPane = 3
                    lform.Items.Item("51").FromPane = 3
                    lform.Items.Item("55").FromPane = 3

                    lform.Items.Item("33").FromPane = 3
                    lform.Items.Item("53").FromPane = 3

                    lform.Items.Item("60").FromPane = 3

                    lform.Items.Item("tFrequQte").FromPane = 3
                    lform.Items.Item("cFrequUnit").FromPane = 3
                    lform.Items.Item("cTypeDoc").FromPane = 3
                    lform.Items.Item("tJourGen").FromPane = 3
                    lform.Items.Item("cSouche").FromPane = 3
                    lform.Items.Item("cTermEchu").FromPane = 3
                    lform.Items.Item("tAlerteTex").FromPane = 3
                    lform.Items.Item("tAlerteDat").FromPane = 3
                    lform.Items.Item("bPrevisu").FromPane = 3


                    lform.Items.Item("tDemande").FromPane = 1
                    lform.Items.Item("cDemande").FromPane = 1
                    lform.Items.Item("tDemande").ToPane = 1
                    lform.Items.Item("cDemande").ToPane = 1


                    ' "E" is the only source type this case allows, so it is selected and the
                    ' combo is locked.
                    CType(lform.Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Select("E", SAPbouiCOM.BoSearchKey.psk_ByValue)

                    'Mode Normal
                    lform.Items.Item("tFiltre").Click()

                    lform.Items.Item("cTypeSelec").Enabled = False
                ' An undefined contract type leaves the layout as loaded.
                Case enTypeContrat.NonDefini

            End Select

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 20, True)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a click on the selection grid by sorting it, changing the selection, or validating
    ''' the picked row and recording it as the wizard's source document.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Dim lInternalRow As Integer
        Dim ZeGrid As SAPbouiCOM.Grid
        Dim ZeRs As SAPbobsCOM.Recordset
        Dim Zestring As String

        Try

            ZeGrid = CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)

            ' A click on the row header skips sorting and selection changes, but the current
            ' selection is still processed below.
            If pEvent.ColUID <> "RowsHeader" Then

                ' Row -1 is a column header. For example, clicking column ab]c sorts by [ab]]c];
                ' the closing bracket is doubled so that the name stays inside the brackets. The
                ' ">" column clears the sort. The grid is then reloaded with the new order.
                If pEvent.Row = -1 Then
                    If pEvent.ColUID.ToString.Trim = ">" Then
                        frmAssistantRenouvellement_ReqSql_OrderBy = ""
                    Else
                        frmAssistantRenouvellement_ReqSql_OrderBy = " ORDER BY [" & pEvent.ColUID.Replace("]", "]]") & "]"
                    End If
                    frmAssistantRenouvellement_LoadTab2(pFormUID, False)
                    'Ajout instruction pour gérer le click sur le header permettant un tri dynamique
                Else
                    ' Unless modifier value 4096 is held and the grid is not in auto mode, the
                    ' selection is cleared first. A plain click therefore selects only the clicked
                    ' row.
                    If pEvent.Modifiers <> 4096 OrElse ZeGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto Then   'si CTRL Alors selection cumulative
                        ZeGrid.Rows.SelectedRows.Clear()
                    End If

                    ' The clicked row is toggled, so clicking a selected row deselects it.
                    If ZeGrid.Rows.IsSelected(pEvent.Row) Then
                        ZeGrid.Rows.SelectedRows.Remove(pEvent.Row)
                    Else
                        ZeGrid.Rows.SelectedRows.Add(pEvent.Row)
                    End If
                End If

            End If

            ' Only the first row in selection order is used. The grid row index is turned into a
            ' data-table index so that the values still line up after sorting.
            If ZeGrid.Rows.SelectedRows.Count > 0 Then
                'Récupération de l'index du tableau des datas liés à la Grid avec celui de la Grid
                lInternalRow = ZeGrid.GetDataTableRowIndex(ZeGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))

                'Récupération de la clé suivant le type de document
                frmAssistantRenouvellement_Key = ZeGrid.DataTable.GetValue(0, lInternalRow)

                frmAssistantRenouvellement_TypeDocSource = CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value

                Select Case frmAssistantRenouvellement_TypeDocSource
                    ' For a delivery note, the key is used as the numeric base entry of its
                    ' serial-number lines. Those serials are then checked for active contracts
                    ' that are not warranties, and any match refuses the note.
                    Case "L"
                        ZeRs = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
                        ZeRs.DoQuery("select sri1.itemcode, osri.intrserial, octr.contractid, octr.CstmrCode, octr.CstmrName, octr.Descriptio from sri1 " & _
                                     "INNER JOIN OSRI ON OSRI.ItemCode=SRI1.ItemCode AND OSRI.SysSerial=SRI1.SysSerial " & _
                                     "left join ctr1 on ctr1.itemcode=sri1.itemcode and ctr1.internalsn=osri.intrserial " & _
                                     "left join octr on octr.contractid=ctr1.contractid where octr.srvctype<>'W' and octr.status='A' and sri1.baseentry=" & CInt(ZeGrid.DataTable.GetValue(0, lInternalRow)).ToString)
                        If Not ZeRs.EoF Then
                            ' The message lists one line per match: item, serial, contract,
                            ' customer code and name, and description.
                            Zestring = "Ce BL contient une ou plusieurs FE déjà associées à un contrat actif (autre que de garantie) et ne peut donc faire l'objet d'une mise en service." & vbNewLine & vbNewLine
                            While Not ZeRs.EoF
                                Zestring &= ZeRs.Fields.Item(0).Value.ToString & " - " & ZeRs.Fields.Item(1).Value.ToString & " : Contrat " & ZeRs.Fields.Item(2).Value.ToString & ", Client " & ZeRs.Fields.Item(3).Value.ToString & " " & ZeRs.Fields.Item(4).Value.ToString & " (" & ZeRs.Fields.Item(5).Value.ToString & ")" & vbNewLine
                                ZeRs.MoveNext()
                            End While
                            SBOapp.MessageBox(Zestring & vbNewLine, , "Ok")
                            ' A refused delivery note leaves Key and TypeDocSource holding it. The
                            ' Next button is disabled.
                            SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
                            Exit Sub
                        End If
                    Case "C"
                        ' For a service contract, column 2 holds the customer code. Other source
                        ' types leave the card code as it already was.
                        frmAssistantRenouvellement_CardCode = ZeGrid.DataTable.GetValue(2, lInternalRow)
                End Select
                ' The choose-from-list conditions are updated with the current card code before
                ' the equipment cards are looked up.
                ModifConditionOnCFL(SBOforms.Item(pFormUID), frmAssistantRenouvellement_CardCode)

                frmAssistantRenouvellement_FindFE(pFormUID)

                ' The pre-filled quote flag is reset, and Next is enabled, only after a row passes
                ' the checks.
                frmAssistantRenouvellement_DevisPreRempli = False

                'Suivant Ok
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
            End If
        Catch ex As Exception
            ' Errors are reported on the status bar. In that case Next keeps whatever state it had
            ' before.
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 20, True)
        End Try
    End Sub

End Module
