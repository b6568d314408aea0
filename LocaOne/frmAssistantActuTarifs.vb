''' <summary>
''' Runs a two-screen wizard in the SAP Business One UI that picks service contracts through filter
''' criteria, then rewrites the unit prices and/or VAT codes on the quotations linked to them. Load
''' builds a uniquely named form from an XML definition and seeds its defaults, and ItemEvent sends
''' button presses, choose-from-list picks and form close to the matching handlers. Next moves from
''' the filter pane to the grid pane. Both the grid and the final update run the query that
''' BuilSelectQuery builds from the form's current data sources. Validation walks those contracts
''' and updates each quotation, logging an event row after each successful price update. It then
''' commits or rolls back an optional transaction, depending on whether any error text was
''' collected. A characteristic-selection dialog held in a module field reports back through
''' SelectCompleted, which stores codes and names in data sources that the query builder reads.
''' </summary>
Module frmAssistantActuTarifs
    ''' <summary>
    ''' Added to the form UID on each load and then incremented, so successive instances get
    ''' IXVINOR_FAsATR0, then IXVINOR_FAsATR1, and so on.
    ''' </summary>
    Public IXVINOR_FAssATR_Count As Integer
    ''' <summary>
    ''' The last pane is where the Next button is relabelled and a further press runs Validation
    ''' instead of advancing.
    ''' </summary>
    Const frmAssistantActuTarifs_NbEcran As Integer = 2 ' Nombre d'écran
    ''' <summary>
    ''' Declared WithEvents so that SelectCompleted is wired to it. Each press of bSelCaract
    ''' replaces the instance, and the callback receives the parent form UID, so results go to the
    ''' form that opened the dialog.
    ''' </summary>
    Private WithEvents FrmSelectATR As LorriNo.frmSelect

    ''' <summary>
    ''' pBubbleEvent is never changed, so SBO always goes on with its default handling after these
    ''' handlers run.
    ''' </summary>
    Public Sub frmAssistantActuTarifs_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                ChooseFromList(pFormUID, pEvent)

            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "bSuivant"
                        frmAssistantActuTarifs_bSuivant_Click(pFormUID)

                    Case "bPrecedent"
                        frmAssistantActuTarifs_bPrecedent_Click(pFormUID)

                    Case "bSelCaract"
                        ' Nothing is read back here. The selection arrives later through
                        ' FrmSelectATR_SelectCompleted. KeyColumn matches the first alias of the
                        ' SQL, so the values returned are characteristic numbers.
                        FrmSelectATR = New LorriNo.frmSelect(pFormUID)
                        FrmSelectATR.KeyColumn = "Caractéristique No"
                        FrmSelectATR.title = "Selection de caractéristique(s)"
                        FrmSelectATR.SQL_Select(True) = "select GroupCode 'Caractéristique No',GroupName 'Nom'  from OCQG "
                End Select

            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                LorriNo.SBOTools.FormSaveSettings("LocaOne", pFormUID, True, False)

        End Select
    End Sub

    ''' <summary>
    ''' Creates a new wizard instance. Its UID must be unique and must be written into the XML
    ''' before LoadBatchActions creates the form. The form is then looked up by that UID to fill
    ''' combos and defaults.
    ''' </summary>
    Public Sub frmAssistantActuTarifs_Load()
        Dim oXMLDoc As New Xml.XmlDocument
        Dim SBOf As SAPbouiCOM.Form
        Dim cbo As SAPbouiCOM.ComboBox
        Dim pFormUID As String

        Try
            pFormUID = "IXVINOR_FAsATR" & IXVINOR_FAssATR_Count.ToString
            ' Incremented after the UID is built, so the first instance uses suffix 0.
            IXVINOR_FAssATR_Count += 1

            'Chargement du fichier de form
            oXMLDoc.Load(AppPath & "frmAssATR.srf")
            ' Rewrites a fixed folder prefix embedded in the form file to AppPath, so resources
            ' the form references resolve from the application folder.
            oXMLDoc.InnerXml = oXMLDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
            ' Overrides the fixed uid in the .srf. Without it, a second instance would clash with
            ' the first when loaded.
            oXMLDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = pFormUID
            ' Saved settings are merged into the XML before the form exists, so they apply at
            ' creation.
            LorriNo.SBOTools.FormXMLLoadSettings("LocaOne", oXMLDoc, True, False)
            SBOapp.LoadBatchActions(oXMLDoc.InnerXml)

            ' Chargement des listes déroulantes et des valeurs par défaut
            SBOf = SBOforms.Item(pFormUID)

            cbo = SBOf.Items.Item("cModeleCon").Specific
            ' "(tous)" is added by hand first. Both BuilSelectQuery and the filter code treat this
            ' value, or no selection, as no template filter.
            cbo.ValidValues.Add("(tous)", "(tous)")

            LorriNo.SBOTools.UI.ComboBox.LoadValidValuesByXML(pFormUID, "cModeleCon", "SELECT TmpltName FROM OCTT", True)
            ' The UNION puts "(tous)" as the first entry. GroupCode is cast to text so both
            ' branches of the UNION have matching column types, and GROUPtype='C' keeps customer
            ' groups only.
            LorriNo.SBOTools.UI.ComboBox.LoadValidValuesByXML(pFormUID, "cSelGrpCli", "SELECT '(tous)','(tous)' UNION ALL SELECT CAST(GroupCode AS VARCHAR(10)) 'Groupe No', GroupName  'Nom' from OCRG where GROUPtype='C'", False)
            ' Validation tests only for "OQUT", meaning the line's current unit price. Any other
            ' value, here "OCRD", fetches the partner price through GetItemPrice.
            LorriNo.SBOTools.UI.ComboBox.LoadValidValuesByXML(pFormUID, "cTarifBase", "SELECT 'OQUT', 'Prix actuel du devis modèle' UNION ALL SELECT 'OCRD', 'Tarif du partenaire'", False)
            SBOf.DataSources.UserDataSources.Item("TarifBase").ValueEx = "OQUT"

            ' A factor of 1.0 leaves prices unchanged apart from the chosen rounding.
            SBOf.Items.Item("tFacteur").Specific.Value = "1.0"
            ' These six codes are exactly the cases of the Select Case in Validation. Any other
            ' value would leave the computed price unrounded.
            LorriNo.SBOTools.UI.ComboBox.LoadValidValuesByXML(pFormUID, "cMetArrond", "SELECT 'CS','au centime supérieur'  UNION ALL SELECT 'ES','à l''euro supérieur' UNION ALL SELECT 'CP','au centime le plus proche' UNION ALL SELECT 'EP','à l''euro le plus proche' UNION ALL SELECT 'CI','au centime inférieur' UNION ALL SELECT 'EI','à l''euro inférieur'", False)
            SBOf.DataSources.UserDataSources.Item("MetArrond").ValueEx = "CP"

            ' Only the display name is set. CarClients stays empty, which BuilSelectQuery reads as
            ' no characteristic filter.
            SBOf.DataSources.UserDataSources.Item("CarNames").ValueEx = "(Toutes)"

            ' Defaults: run inside a transaction, do not stop at the first failure, and swap VAT
            ' code C6 for C7 when the VAT change is ticked.
            LorriNo.SBOTools.SetValDataSource(pFormUID, "Transact", "Y", True)
            LorriNo.SBOTools.SetValDataSource(pFormUID, "FailOnErr", "N", True)
            LorriNo.SBOTools.SetValDataSource(pFormUID, "AncienTVA", "C6", True)
            LorriNo.SBOTools.SetValDataSource(pFormUID, "NouvTVA", "C7", True)

            ' Starts disabled because the wizard opens on pane 1, where there is nothing to go
            ' back to.
            SBOf.Items.Item("bPrecedent").Enabled = False

            SBOforms.Item(pFormUID).PaneLevel = 1

        Catch ex As Exception
            LorriNo.SBOTools.SetStatusBarMessage("LocaOne : frmAssistantActuTarifs_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Declared without a return type, so it returns Object, though every path returns a String.
    ''' The base query keeps contracts whose status is not 'T' and whose user-table row holds a
    ''' non-zero U_NumDevis. Each filter below adds an AND only when its data source is set. The
    ''' aliases "Contrat" and "Devis" are read by name in Validation, so renaming them breaks the
    ''' update loop.
    ''' </summary>
    Public Function frmAssistantActuTarifs_BuilSelectQuery(ByVal pFormUID As String)
        Dim SBOf As SAPbouiCOM.Form
        Dim ActeursDS As SAPbouiCOM.UserDataSources
        Dim CarClients() As String
        Dim cb As SAPbouiCOM.ComboBox
        Dim SQL As String

        SBOf = SBOapp.Forms.Item(pFormUID)
        ActeursDS = SBOf.DataSources.UserDataSources

        SQL = "SELECT T0.contractid as 'Contrat', CstmrCode AS 'Code Client', CstmrName AS 'Nom Client', CntrcTmplt AS 'Type contrat', StartDate as 'Date début', T1.U_NumDevis AS 'Devis' FROM OCTR T0 LEFT JOIN [@IXVINOR_CONTRATSERVICE] T1 ON T1.Code=T0.ContractID WHERE T0.[Status] <>'T' AND ISNULL(U_NumDevis,0)<>0 "
        ' "(tous)" skips the filter. Otherwise the value goes through ListeEntiersSQL, so ""
        ' becomes "IN (NULL)" and matches no contract.
        If LorriNo.SBOTools.GetValDataSource(pFormUID, "GrpClients", True) <> "(tous)" Then SQL = SQL & " And CstmrCode in (Select CardCode from OCRD where GroupCode in (" & ListeEntiersSQL(LorriNo.SBOTools.GetValDataSource(pFormUID, "GrpClients", True)) & "))"
        ' The two bounds are inclusive string comparisons on the customer code, and either can be
        ' left empty for an open range.
        If LorriNo.SBOTools.GetValDataSource(pFormUID, "ClientDu", True).Trim <> "" Then SQL = SQL & " AND CstmrCode>='" & ObsaTix.Objets.StrClean(LorriNo.SBOTools.GetValDataSource(pFormUID, "ClientDu", True)) & "' "
        If LorriNo.SBOTools.GetValDataSource(pFormUID, "ClientAu", True).Trim <> "" Then SQL = SQL & " AND CstmrCode<='" & ObsaTix.Objets.StrClean(LorriNo.SBOTools.GetValDataSource(pFormUID, "ClientAu", True)) & "' "
        ' The subquery starts with "1=0" so that each parsed characteristic can be appended as an
        ' OR. For example, "3, 7" gives "1=0 or QryGroup3='Y' or QryGroup7='Y'". If no entry
        ' parses as an integer, only 1=0 remains and every contract is excluded.
        If LorriNo.SBOTools.GetValDataSource(pFormUID, "CarClients", True) <> "" Then
            SQL = SQL & " And CstmrCode in (Select CardCode from OCRD Where 1=0 "
            CarClients = LorriNo.SBOTools.GetValDataSource(pFormUID, "CarClients", True).Split(",")
            For Each carac In CarClients
                Dim nCarac As Integer
                If Integer.TryParse(carac.Trim, nCarac) Then SQL = SQL & " or QryGroup" & nCarac.ToString & "='Y' "
            Next
            SQL = SQL & ")"
        End If

        cb = SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific
        ' No selection, an empty value or "(tous)" all mean every contract template.
        If Not cb.Selected Is Nothing Then
            If Not (cb.Selected.Value = "" Or cb.Selected.Value = "(tous)") Then
                SQL = SQL & " AND CntrcTmplt='" & ObsaTix.Objets.StrClean(cb.Selected.Value) & "'"
            End If
        End If


        ' Filters on one exact contract ID when given.
        If LorriNo.SBOTools.GetValDataSource(pFormUID, "ContractID", True).Trim <> "" Then SQL = SQL & " AND ContractID='" & ObsaTix.Objets.StrClean(LorriNo.SBOTools.GetValDataSource(pFormUID, "ContractID", True)) & "' "
        ' Inclusive start-date bounds. The data source text is embedded as a quoted literal after
        ' StrClean.
        If LorriNo.SBOTools.GetValDataSource(pFormUID, "DateDebDu", True).Trim <> "" Then SQL = SQL & " AND StartDate>='" & ObsaTix.Objets.StrClean(LorriNo.SBOTools.GetValDataSource(pFormUID, "DateDebDu", True)) & "' "
        If LorriNo.SBOTools.GetValDataSource(pFormUID, "DateDebAu", True).Trim <> "" Then SQL = SQL & " AND StartDate<='" & ObsaTix.Objets.StrClean(LorriNo.SBOTools.GetValDataSource(pFormUID, "DateDebAu", True)) & "' "

        Return SQL
    End Function

    ''' <summary>
    ''' Keeps only the entries that parse as integers, so " 2, x,5" gives "2,5". When none parse it
    ''' returns "NULL", so the caller's IN list is never empty parentheses and simply matches
    ''' nothing.
    ''' </summary>
    Private Function ListeEntiersSQL(ByVal pValeurs As String) As String
        Dim codes As New System.Collections.Generic.List(Of String)
        Dim n As Integer
        For Each v As String In pValeurs.Split(","c)
            If Integer.TryParse(v.Trim, n) Then codes.Add(n.ToString)
        Next
        If codes.Count = 0 Then Return "NULL"
        Return String.Join(",", codes.ToArray())
    End Function

    ''' <summary>
    ''' Runs the current filter query into the grid's DataTable, replacing its earlier rows. It is
    ''' called each time pane 2 is reached.
    ''' </summary>
    Public Sub frmAssistantActuTarifs_LoadEcran2(ByVal pFormUID As String)
        Dim xGrid As SAPbouiCOM.Grid

        xGrid = SBOapp.Forms.Item(pFormUID).Items.Item("ZeGrid").Specific
        xGrid.DataTable.ExecuteQuery(frmAssistantActuTarifs_BuilSelectQuery(pFormUID))

    End Sub

    ''' <summary>
    ''' The group check runs on every press, including the final one that starts Validation. The
    ''' combo offers "(tous)" as a value, so an empty selection is the only case blocked.
    ''' </summary>
    Public Sub frmAssistantActuTarifs_bSuivant_Click(ByVal pFormUID As String)

        'Validation des données fournies dans les écrans
        If LorriNo.SBOTools.GetValDataSource(pFormUID, "GrpClients", True) = "" Then
            SBOapp.MessageBox("Vous devez sélectionner un groupe client.", 1, "Ok", "", "")
            Exit Sub
        End If

        ' Bouton Suivant : si on est sur un des premiers écrans d'information (levels 1 à last -1), on affiche l'écran suivant
        ' Sinon on lance le traitement.
        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True

        ' Below the last pane it advances. On the last pane the same button acts as Terminer.
        If SBOforms.Item(pFormUID).PaneLevel < frmAssistantActuTarifs_NbEcran Then
            ' On avance d'un écran
            SBOforms.Item(pFormUID).PaneLevel += 1

            ' Remplacement du libellé du bouton suivant
            If SBOforms.Item(pFormUID).PaneLevel = frmAssistantActuTarifs_NbEcran Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If

            ' Préparation de l'écran à afficher
            If SBOforms.Item(pFormUID).PaneLevel = frmAssistantActuTarifs_NbEcran Then
                ' The grid reloads each time pane 2 is entered, so filter changes made after going
                ' back are picked up.
                frmAssistantActuTarifs_LoadEcran2(pFormUID)
            End If
        Else
            ' On a un appui sur le bouton suivant à la manière d'un bouton terminer, donc on lance le traitement
            frmAssistantActuTarifs_Validation(pFormUID)
        End If
    End Sub

    ''' <summary>
    ''' Moving back always restores the "Suivant" caption, because only the last pane shows
    ''' "Terminer".
    ''' </summary>
    Public Sub frmAssistantActuTarifs_bPrecedent_Click(ByVal pFormUID As String)
        ' Bouton Precedent : si on n'est pas sur le premier écran, on affiche l'écran précédent
        If SBOforms.Item(pFormUID).PaneLevel > 1 Then
            ' On recule d'un écran
            SBOforms.Item(pFormUID).PaneLevel -= 1
            ' Remplacement du libellé du bouton suivant
            CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Suivant"
            ' Disables the button again once pane 1 is reached, matching the state Load sets up.
            If SBOforms.Item(pFormUID).PaneLevel <= 1 Then
                ' Arrivée au level 1, on ne peut plus reculer
                SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
            End If
        Else
            ' Keeps the button disabled if it is somehow pressed while already on pane 1.
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Copies the first column of the first selected row into the user data source bound to the
    ''' edit text that raised the event. Only that first row is kept, even when several are
    ''' selected. The edit text must be bound to a user data source, because its DataBind.Alias is
    ''' used as the key.
    ''' </summary>
    Public Sub ChooseFromList(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Dim oCFLEvento As SAPbouiCOM.IChooseFromListEvent
        Dim oDTFact As SAPbouiCOM.DataTable
        Dim oEditText As SAPbouiCOM.EditText

        Try
            ' The same event object also implements the choose-from-list interface, which exposes
            ' SelectedObjects.
            oCFLEvento = pEvent
            oEditText = SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific

            oDTFact = oCFLEvento.SelectedObjects

            ' Events that carry no selection, such as a cancelled list, leave the field untouched.
            If Not oDTFact Is Nothing Then
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(oEditText.DataBind.Alias).Value = oDTFact.GetValue(0, 0).ToString
            End If


        Catch ex As Exception
            LorriNo.SBOTools.StatusBarSetText("LocaOne : ChooseFromList : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the filter query, asks for confirmation and loops over the matching contracts. For
    ''' each one it loads the quotation, redates it, and applies the price recalculation and/or VAT
    ''' swap to lines within the item range. It then saves the quotation, logging the outcome.
    ''' Failures are appended to Msg. At the end, an empty Msg commits the optional transaction and
    ''' anything else rolls it back. The form is then closed and the COM objects released.
    ''' </summary>
    Public Sub frmAssistantActuTarifs_Validation(ByVal pFormUID As String)
        Dim aqySelect As String
        Dim rsetContrats, rsetTMP As SAPbobsCOM.Recordset
        Dim NumDev, NumCont As String
        Dim Msg As String = ""
        Dim Facteur As Double
        Dim TarifBase As String
        Dim Arrondi As String
        Dim bTrans As Boolean
        Dim bEchec As Boolean
        Dim ArticuleDu, ArticuleAu As String
        Dim Affich As String
        Dim MsgRet As Integer
        Dim Progress As SAPbouiCOM.ProgressBar
        Dim Recalc As Boolean
        Dim ChangeTVA As Boolean
        Dim AncienTVA As String
        Dim NouvTVA As String
        Dim ProgressStop As Boolean

        Dim oDocOfr As SAPbobsCOM.Documents
        Dim oNbLigns As Integer
        Dim i As Integer
        Dim PrixBase As Double
        Dim NewPrix As Double
        Dim CardCod As String

        ' The update set comes from the form values at this moment, not from the rows shown in the
        ' grid.
        aqySelect = frmAssistantActuTarifs_BuilSelectQuery(pFormUID)

        rsetContrats = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rsetTMP = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Msg = ""

        Facteur = ObsaTix.Objets.xVal(LorriNo.SBOTools.GetValEditText(pFormUID, "tFacteur"))
        TarifBase = LorriNo.SBOTools.GetValDataSource(pFormUID, "TarifBase", True)
        Arrondi = LorriNo.SBOTools.GetValDataSource(pFormUID, "MetArrond", True)
        bTrans = (LorriNo.SBOTools.GetValDataSource(pFormUID, "Transact", True) = "Y")
        bEchec = (LorriNo.SBOTools.GetValDataSource(pFormUID, "FailOnErr", True) = "Y")
        Recalc = (LorriNo.SBOTools.GetValDataSource(pFormUID, "Recalc", True) = "Y")
        ChangeTVA = (LorriNo.SBOTools.GetValDataSource(pFormUID, "ModifTVA", True) = "Y")
        AncienTVA = LorriNo.SBOTools.GetValDataSource(pFormUID, "AncienTVA", True)
        NouvTVA = LorriNo.SBOTools.GetValDataSource(pFormUID, "NouvTVA", True)

        ArticuleDu = LorriNo.SBOTools.GetValDataSource(pFormUID, "ArticleDu", True)
        ArticuleAu = LorriNo.SBOTools.GetValDataSource(pFormUID, "ArticleAu", True)

        ' With neither option ticked, it exits before any query runs or any transaction starts.
        If Not Recalc And Not ChangeTVA Then
            SBOapp.MessageBox("Rien à effectuer.", 1, "Ok", "", "")
            Exit Sub
        End If

        ' With both options ticked the prompt reads "Confirmez-vous l'actualisation des tarifs et
        ' la modification du code de TVA pour ces devis modèles ?".
        Affich = "Confirmez-vous "
        If Recalc Then Affich = Affich & "l'actualisation des tarifs"
        If ChangeTVA Then
            If Recalc Then Affich = Affich & " et "
            Affich = Affich & "la modification du code de TVA"
        End If
        Affich = Affich & " pour ces devis modèles ?"

        MsgRet = SBOapp.MessageBox(Affich, 1, "Oui", "Non", "")

        ' Only button 1 ("Oui") goes on. Closing or "Non" leaves the wizard open with nothing
        ' changed.
        If MsgRet <> 1 Then Exit Sub

        rsetContrats.DoQuery(aqySelect)
        ' The bar's maximum is the number of contracts, and it advances once per contract,
        ' whatever the outcome.
        Progress = SBOapp.StatusBar.CreateProgressBar("Mise à jour des devis modèles...", rsetContrats.RecordCount, False)
        Progress.Value = 0
        ProgressStop = False

        Try
        ' When started, the transaction covers every quotation update and every event insert, so
        ' the final commit or rollback applies to all of them together.
        If bTrans Then LorriNo.SBOTools.StartTransaction()
        Do While Not rsetContrats.EoF
            ' A fresh Documents object is created on each pass and released at the end of the
            ' pass, or in the Catch if an exception ends the loop.
            oDocOfr = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)

            NumDev = rsetContrats.Fields.Item("Devis").Value.ToString
            NumCont = rsetContrats.Fields.Item("Contrat").Value.ToString

            ' The "Devis" column holds the document number. GetByKey needs the internal entry, so
            ' that entry is looked up first. A quotation that cannot be found takes the
            ' "inaccessible" branch.
            If oDocOfr.GetByKey(LorriNo.SBOTools.GetSelect("SELECT DocEntry FROM OQUT WHERE DocNum=" & NumDev)) Then
                If Recalc Then LorriNo.SBOTools.AddLog("Mise à jour des tarifs du devis " & NumDev & " du contrat " & NumCont & " suivant un facteur de " & Facteur.ToString & " par rapport à " & TarifBase & " avec un arrondi " & Arrondi & " : Début du traitement", 5)
                If ChangeTVA Then LorriNo.SBOTools.AddLog("Mise à jour des code TVA du devis " & NumDev & " du contrat " & NumCont & " : Ancien Code=" & AncienTVA & ", Nouveau Code=" & NouvTVA & " : Début du traitement", 5)

                ' Recup CardCode pour l'enregistrement des évènements ultérieurs
                CardCod = oDocOfr.CardCode

                ' Date demandée : début de la période de la série du devis
                oDocOfr.DocDate = LorriNo.SBOTools.GetSelect("select min(F_RefDate) from ofpr where Indicator = (select Indicator from nnm1 where ObjectCode=23 and Series=" & oDocOfr.Series.ToString & ")")
                ' DocDate was just set to the earliest period start among the posting periods
                ' sharing the quotation series' indicator (object 23 is the quotation type). The
                ' due date and tax date are aligned to it.
                oDocOfr.DocDueDate = oDocOfr.DocDate
                oDocOfr.TaxDate = oDocOfr.DocDate

                ' On boucle sur les lignes, on met à jour et on teste si on peut updater. Par sûreté, car devis généré par LocaOne
                oNbLigns = oDocOfr.Lines.Count
                ' Every line is visited, but only lines inside the item range are changed. The
                ' quotation is saved even when no line matched.
                For i = 0 To oNbLigns - 1
                    oDocOfr.Lines.SetCurrentLine(i)
                    ' Inclusive string bounds on the item code. An empty bound leaves that side
                    ' open.
                    If ArticuleDu = "" OrElse oDocOfr.Lines.ItemCode >= ArticuleDu Then
                        If ArticuleAu = "" OrElse oDocOfr.Lines.ItemCode <= ArticuleAu Then
                            If Recalc Then
                                ' Recherche du prix de base
                                If TarifBase = "OQUT" Then
                                    ' With OQUT the new price builds on the price already on the
                                    ' line, so running the wizard twice compounds the factor.
                                    PrixBase = oDocOfr.Lines.UnitPrice
                                Else
                                    PrixBase = LorriNo.SBOTools.GetItemPrice(oDocOfr.Lines.ItemCode, oDocOfr.CardCode, oDocOfr.Lines.Quantity, Date.MinValue)
                                End If
                                ' Nouveau prix
                                NewPrix = PrixBase * Facteur
                                ' Arrondi
                                Select Case Arrondi
                                    ' Rounding is applied after the factor. With base 12.345 and
                                    ' factor 1.1 (13.5795): CS gives 13.58, ES gives 14, CP gives
                                    ' 13.58, EP gives 14, CI gives 13.57 and EI gives 13.
                                    Case "CS"
                                        NewPrix = Math.Ceiling(NewPrix * 100) / 100
                                    Case "ES"
                                        NewPrix = Math.Ceiling(NewPrix)
                                    Case "CP"
                                        NewPrix = Math.Round(NewPrix, 2, MidpointRounding.AwayFromZero)
                                    Case "EP"
                                        ' AwayFromZero sends a midpoint upward in magnitude, so
                                        ' 2.5 becomes 3 rather than 2.
                                        NewPrix = Math.Round(NewPrix, 0, MidpointRounding.AwayFromZero)
                                    Case "CI"
                                        NewPrix = Math.Floor(NewPrix * 100) / 100
                                    Case "EI"
                                        NewPrix = Math.Floor(NewPrix)
                                End Select
                                ' Modif du prix
                                oDocOfr.Lines.UnitPrice = NewPrix
                            End If
                            ' Changement de code de TVA
                            If ChangeTVA Then
                                ' Only lines that carry exactly the old code are switched. Lines
                                ' with any other VAT group keep it.
                                If oDocOfr.Lines.VatGroup = AncienTVA Then oDocOfr.Lines.VatGroup = NouvTVA
                            End If
                        End If
                    End If
                Next

                ' Mise à jour du devis
                If oDocOfr.Update = 0 Then
                    ' Update returned 0, which means success. An event row is written only for
                    ' price recalculation, not for a VAT-only change.
                    If Recalc Then
                        LorriNo.SBOTools.AddLog("Mise à jour des tarifs du devis " & NumDev & " du contrat " & NumCont & " suivant un facteur de " & Facteur.ToString & " par rapport à " & TarifBase & " avec un arrondi " & Arrondi & " : Ok", 3)

                        ' Enregistrement de l'événement
                        LorriNo.SBOTools.AddLog("frmAssistantActuTarifs_Validation : Création d'un événement dans IXVINOR_LOCAONE_EVTCS", 4)
                        ' Code and Name both get the highest numeric code plus one, computed
                        ' inside the same INSERT…SELECT. On an empty table MAX gives NULL and
                        ' COALESCE yields 0. The contract ID is inserted without quotes.
                        aqySelect = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " &
                            "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & NumCont & ", "
                        aqySelect = aqySelect & "'" & ObsaTix.Objets.StrClean(CardCod) & "', "
                        ' Date as yyyyMMdd and time as HHmm, so 14:05 is stored as "1405".
                        aqySelect = aqySelect & "'" & Format(Date.Now, "yyyyMMdd") & "',"
                        aqySelect = aqySelect & "'" & Format(Date.Now, "HHmm") & "',"
                        aqySelect = aqySelect & "15," ' Actualisation du tarif
                        ' This empty value fills U_Date1. The summary that follows goes to
                        ' U_Libelle1, e.g. "Facteur=1.1, Base=OQUT, Arrondi=CP".
                        aqySelect = aqySelect & "''," ' Libre
                        aqySelect = aqySelect & "'Facteur=" & Facteur.ToString & ", Base=" & ObsaTix.Objets.StrClean(TarifBase) & ", Arrondi=" & ObsaTix.Objets.StrClean(Arrondi) & "',"
                        aqySelect = aqySelect & "'',"
                        aqySelect = aqySelect & "'',"
                        aqySelect = aqySelect & "'',"
                        aqySelect = aqySelect & "'" & ObsaTix.Objets.StrClean(SBOcomp.UserName) & "',"
                        aqySelect = aqySelect & "'" & ObsaTix.Objets.StrClean(My.Computer.Name) & "'"
                        ' An aggregate with no GROUP BY returns exactly one row even when the
                        ' table is empty, so exactly one event row is inserted.
                        aqySelect = aqySelect & " FROM [@IXVINOR_LOCAONE_EVTCS]"
                        LorriNo.SBOTools.AddLog("frmAssistantActuTarifs_Validation : " & aqySelect, 6)
                        rsetTMP.DoQuery(aqySelect)

                    End If
                    If ChangeTVA Then
                        LorriNo.SBOTools.AddLog("Mise à jour des code TVA du devis " & NumDev & " du contrat " & NumCont & "  : Ancien Code=" & AncienTVA & ", Nouveau Code=" & NouvTVA & " : Ok", 3)
                    End If
                Else
                    ' Failure branch. The error text is read from the company object after the
                    ' failed Update and also goes into Msg, whose content later forces a rollback.
                    If Recalc Then
                        LorriNo.SBOTools.AddLog("Mise à jour des tarifs du devis " & NumDev & " du contrat " & NumCont & " suivant un facteur de " & Facteur.ToString & " par rapport à " & TarifBase & " avec un arrondi " & Arrondi & " : Echec : " & SBOcomp.GetLastErrorDescription(), 1)
                    End If
                    If ChangeTVA Then
                        LorriNo.SBOTools.AddLog("Mise à jour des code TVA du devis " & NumDev & " du contrat " & NumCont & "  : Ancien Code=" & AncienTVA & ", Nouveau Code=" & NouvTVA & " : Echec : " & SBOcomp.GetLastErrorDescription(), 1)
                    End If

                    LorriNo.SBOTools.SetStatusBarMessage("Echec de la mise à jour du devis " & NumDev & " du contrat " & NumCont & " : " & SBOcomp.GetLastErrorDescription(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                    Msg = Msg & "Contrat " & NumCont & ", Devis " & NumDev & " : " & SBOcomp.GetLastErrorDescription() & vbCrLf
                    If bEchec Then
                        ' With stop-on-error, the transaction is rolled back here and the loop
                        ' ends. Because InTransaction is then false, the final rollback is
                        ' skipped, but Msg still gets "Les modifications ont été annulées."
                        ' appended.
                        If bTrans AndAlso LorriNo.SBOTools.InTransaction Then LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LorriNo.SBOTools.IconeEnum.Avertissement, False, "Opération annulée")
                        Exit Do
                    End If

                End If
            Else
                ' Reached when the quotation number from the contract cannot be loaded. This
                ' counts as an error just like a failed update.
                LorriNo.SBOTools.SetStatusBarMessage("Le devis " & NumDev & " du contrat " & NumCont & " est inaccessible : " & SBOcomp.GetLastErrorDescription(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Msg = Msg & "Contrat " & NumCont & ", Devis " & NumDev & " : Devis inaccessible : " & SBOcomp.GetLastErrorDescription() & vbCrLf
                If bEchec Then
                    If bTrans AndAlso LorriNo.SBOTools.InTransaction Then LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LorriNo.SBOTools.IconeEnum.Avertissement, False, "Opération annulée")
                    Exit Do
                End If
            End If

            ' The progress bar has its own Try so that a UI error cannot abort the update loop.
            ' Once an error containing that tag occurs, later increments are skipped.
            Try
                If Not ProgressStop Then Progress.Value += 1
            Catch ex As Exception
                If ex.Message.Contains("[66000-88]") Then ProgressStop = True
            End Try

            ' Each quotation object is released before moving on, so COM objects do not pile up
            ' over a long run.
            Runtime.InteropServices.Marshal.ReleaseComObject(oDocOfr)
            oDocOfr = Nothing
            rsetContrats.MoveNext()
        Loop
        Catch ex As Exception
            ' Any unexpected exception ends the whole loop. The contract being processed is
            ' recorded in Msg, so the outcome below is a rollback.
            Msg = Msg & "Contrat " & NumCont & ", Devis " & NumDev & " : " & ex.Message & vbCrLf
            If Not oDocOfr Is Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(oDocOfr)
            oDocOfr = Nothing
        End Try
        Try
            ' Errors from stopping the bar are swallowed so the commit or rollback below always
            ' runs.
            Progress.Stop()
        Catch ex As Exception
        End Try

        LorriNo.SBOTools.AddLog("Fin de la mise à jour des tarifs des devis modèles", 3)
        ' A commit happens only when not a single error message was collected during the run.
        If Msg = "" Then
            If bTrans AndAlso LorriNo.SBOTools.InTransaction Then LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, LorriNo.SBOTools.IconeEnum.Avertissement, False, "Opération annulée")
            SBOapp.MessageBox("Traitement terminé sans erreur.", 1, "Ok", "", "")
        Else
            If bTrans AndAlso LorriNo.SBOTools.InTransaction Then LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LorriNo.SBOTools.IconeEnum.Avertissement, False, "Opération annulée")
            ' The note is added whenever a transaction was requested, including when it was
            ' already rolled back inside the loop.
            If bTrans Then Msg = Msg & vbCrLf & "Les modifications ont été annulées."
            LorriNo.SBOTools.SetMessageBox(Msg, "Erreurs de mises à jour")
        End If

        ' The wizard closes after every run that reaches this point. Only the "Rien à effectuer"
        ' and declined-confirmation exits keep it open.
        SBOforms.Item(pFormUID).Close()
        Runtime.InteropServices.Marshal.ReleaseComObject(rsetContrats)
        Runtime.InteropServices.Marshal.ReleaseComObject(rsetTMP)
        Runtime.InteropServices.Marshal.ReleaseComObject(Progress)

        rsetContrats = Nothing
        rsetTMP = Nothing
        Progress = Nothing
        ' Forces collection after the explicit releases so the remaining COM wrappers are freed
        ' promptly.
        GC.Collect()
    End Sub


    ''' <summary>
    ''' Turns the dialog's selection into two data sources. CarClients gets a comma list of integer
    ''' codes, which BuilSelectQuery reads. CarNames gets the matching names, one per line, for
    ''' display. A Nothing selection, or one with no numeric entries, yields "(Toutes)" and empty
    ''' codes, which means no characteristic filter.
    ''' </summary>
    Private Sub FrmSelectATR_SelectCompleted(ParentFormUid As String, Colselected As Collection) Handles FrmSelectATR.SelectCompleted
        Dim noms As String = ""
        Dim sql As String
        Dim codes As String = ""
        Dim carac As String
        Dim rstATR As SAPbobsCOM.Recordset

        If Not Colselected Is Nothing Then
            sql = "Select GroupName, GroupCode from OCQG where GroupCode in "
            For Each carac In Colselected
                Dim nCode As Integer
                ' Entries that are not integers are dropped, so only numeric values reach the IN
                ' list.
                If Integer.TryParse(carac, nCode) Then
                    If codes <> "" Then codes = codes & ", "
                    codes = codes & nCode.ToString
                End If
            Next
            If codes <> "" Then
                rstATR = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' For selections 3 and 7 the query ends with "in (3, 7 )". It runs only when at
                ' least one code was kept, so the list is never empty.
                rstATR.DoQuery(sql & "(" & codes & " )")
                Do While Not rstATR.EoF
                    If noms <> "" Then noms = noms & vbCrLf
                    noms = noms & rstATR.Fields.Item(0).Value.ToString
                    rstATR.MoveNext()
                Loop
            End If
        End If

        If noms = "" Then noms = "(Toutes)"
        ' Names longer than 250 characters are cut to their first 247 characters plus "...", which
        ' gives exactly 250.
        SBOforms.Item(ParentFormUid).DataSources.UserDataSources.Item("CarNames").ValueEx = IIf(Len(noms) > 250, Microsoft.VisualBasic.Left(noms, 247) & "...", noms)
        ' The codes are stored as built. An empty string makes BuilSelectQuery skip the
        ' characteristic filter entirely.
        SBOforms.Item(ParentFormUid).DataSources.UserDataSources.Item("CarClients").ValueEx = codes

    End Sub

End Module
