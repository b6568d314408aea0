' Opens the commissioning wizard form and provides small helpers for it. Load first requires a
' non-zero group parameter from a user table, then loads the form definition from an .srf XML file
' and gives it a unique UID. It adapts the form type, title, screen count, combo choices and pane
' layout to the contract type. It also stores item references in shared variables. DoSum and
' CalcTotalDoc add amounts through xVal and write them with two decimals, and
' cDemande_CheckChanged ties the tDemande field to its checkbox.
Imports LorriNo.SBOTools
Imports LorriNo.SBOTools.UI
Imports ObsaTix.Objets
Imports LorriNo
Imports System.Xml
Imports System.Data.OleDb
imports ObsaTix


Partial Module frmAssistantMiseEnService

    ''' <summary>
    ''' Suffix for form UIDs so that each opened wizard gets a distinct one; it is read before being
    ''' incremented, so the first form is IXVINOR_FAsMES0.
    ''' </summary>
    Public IXVINOR_FAssMES_Count As Integer


    ''' <summary>
    ''' Adds every cell of the column, from index 1 to Count, through xVal and writes the result
    ''' with two decimals, e.g. cells 1.5 and 2.25 give "3.75"; an empty column gives "0.00".
    ''' </summary>
    Public Sub frmAssistantMiseEnService_DoSum(ByVal pColonne As SAPbouiCOM.Column, _
                                               ByVal pResultat As SAPbouiCOM.EditText)
        Dim i As Integer
        Dim TotauxGeneral As Double

        TotauxGeneral = 0
        For i = 1 To pColonne.Cells.Count
            TotauxGeneral = TotauxGeneral + xVal(pColonne.Cells.Item(i).Specific.Value)
        Next
        pResultat.Value = Format(TotauxGeneral, "0.00")
    End Sub

    ''' <summary>
    ''' The document total is the sum of the three sub-totals, e.g. 100 + 20.5 + 0 is written as
    ''' "120.50".
    ''' </summary>
    Public Sub frmAssistantMiseEnService_CalcTotalDoc(ByVal pSBOFormItems As SAPbouiCOM.Items)
        Dim DTTot As Double = (xVal(pSBOFormItems.Item("tTotalLoc").Specific.value) + xVal(pSBOFormItems.Item("tTotalEnt").Specific.value) + xVal(pSBOFormItems.Item("tTotalRA").Specific.value))

        pSBOFormItems.Item("tTotalDoc").Specific.Value = Format(DTTot, "0.00")
    End Sub

    ''' <summary>
    ''' Focus moves to tFiltre before tDemande's enabled state changes, since the SDK will not
    ''' disable the item that has focus.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_cDemande_CheckChanged(ByVal pFormUID As String)
        SBOforms.Item(pFormUID).ActiveItem = "tFiltre"

        SBOforms.Item(pFormUID).Items.Item("tDemande").Enabled = CType(SBOforms.Item(pFormUID).Items.Item("cDemande").Specific, SAPbouiCOM.CheckBox).Checked
        ' Unchecking clears tDemande and then runs frmAssistantMiseEnService_PrerenseigneDemande
        ' for the same form.
        If SBOforms.Item(pFormUID).Items.Item("tDemande").Enabled = False Then
            CType(SBOforms.Item(pFormUID).Items.Item("tDemande").Specific, SAPbouiCOM.EditText).Value = ""
            frmAssistantMiseEnService_PrerenseigneDemande(pFormUID)
        End If
    End Sub

    ''' <summary>
    ''' Without an argument the wizard opens for long-term rental.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_Load(Optional ByVal pTypeContrat As enTypeContrat = enTypeContrat.LocationLongueDuree)
        Dim Combo As SAPbouiCOM.ComboBox
        Dim FormUID As String
        Dim sXmlString As New XmlDocument()
        Dim oForm As SAPbouiCOM.Form
        Dim oItems As SAPbouiCOM.Items

        Try
            ' GetByKey("1") positions the params table on row 1, so the field read next comes from
            ' that row; a zero group stops the wizard before any form is created or the UID
            ' counter moves.
            SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").GetByKey("1")
            If SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_GrpDelnk").Value = 0 Then
                SBOapp.MessageBox("Le paramètre obligatoire ""Groupe utilisé pour delink"" n'est pas renseigné. Exécution de l'assistant impossible.", 1, "Ok", "", "")
                Exit Sub
            Else
                SBOTools.oItemGroupsDeLink = SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_GrpDelnk").Value
            End If
            ' The UID is built from the current counter value before the increment.
            FormUID = "IXVINOR_FAsMES" & IXVINOR_FAssMES_Count.ToString
            IXVINOR_FAssMES_Count += 1

            sXmlString.Load(AppPath & "frmAssMES.srf")
            ' A fixed absolute image-folder prefix in the XML is rewritten to AppPath so image
            ' references resolve under the application folder; the form's uid attribute is then
            ' overridden.
            sXmlString.InnerXml = sXmlString.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
            sXmlString.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUID

            ' Short-term rental gets its own form type, title and 3 screens; Entretien gets its
            ' own form type and title with 4 screens; any other type keeps the file's type and
            ' title with 4 screens.
            Select Case pTypeContrat
                Case enTypeContrat.LocationCourteDuree
                    sXmlString.SelectSingleNode("/Application/forms/action/form/@FormType").Value = "IXVINOR_FAssMESP"
                    sXmlString.SelectSingleNode("/Application/forms/action/form/@title").Value = "Assistant de Mise en Service de Location Ponctuelle"
                    frmAssistantMiseEnService_NbEcran = 3
                Case enTypeContrat.Entretien
                    sXmlString.SelectSingleNode("/Application/forms/action/form/@FormType").Value = "IXVINOR_FAssMESE"
                    sXmlString.SelectSingleNode("/Application/forms/action/form/@title").Value = "Assistant de Création de Contrat d'Entretien"
                    frmAssistantMiseEnService_NbEcran = 4
                Case Else
                    frmAssistantMiseEnService_NbEcran = 4
            End Select

            oForm = LoadFormWithSettings("LocaOne", sXmlString)
            oItems = oForm.Items
            ' Garantie and short-term rental hide the activity label and tClgCode.
            If pTypeContrat = enTypeContrat.Garantie OrElse pTypeContrat = enTypeContrat.LocationCourteDuree Then
                oItems.Item("lActivite").Visible = False
                oItems.Item("tClgCode").Visible = False
            End If
            ' Selection sources depend on the type: long-term gets L then E, Entretien gets G then
            ' E, and every other type gets only E.
            Combo = oForm.Items.Item("cTypeSelec").Specific
            If pTypeContrat = enTypeContrat.LocationLongueDuree Then
                Combo.ValidValues.Add("L", "Bon de Livraison")
            End If
            If pTypeContrat = enTypeContrat.Entretien Then
                Combo.ValidValues.Add("G", "Contrat de Garantie")
            End If
            Combo.ValidValues.Add("E", "Fiche Equipement")

            Combo = oForm.Items.Item("cFrequUnit").Specific
            Combo.ValidValues.Add("J", "Jour(s)")
            Combo.ValidValues.Add("S", "Semaine(s)")
            Combo.ValidValues.Add("M", "Mois(s)")
            Combo.ValidValues.Add("A", "An(s)")

            Combo = oForm.Items.Item("cTypeDoc").Specific
            Combo.ValidValues.Add("C", "Commande")
            Combo.ValidValues.Add("L", "Livraison")
            Combo.ValidValues.Add("F", "Facture")

            Combo = oForm.Items.Item("cTermEchu").Specific
            Combo.ValidValues.Add("Y", "Oui")
            Combo.ValidValues.Add("N", "Non")
            ' End-of-term defaults to "N".
            Combo.SelectExclusive("N", SAPbouiCOM.BoSearchKey.psk_ByValue)

            ModifConditionOnCFL(oForm, Nothing)
            ' The union adds a row with an empty code labelled "Aucun" so that no market can be
            ' chosen.
            SBOTools.UI.ComboBox.LoadValidValuesByInLine(oForm.Items.Item("cMarche").Specific, "Select Code, Name from [@MARCHE] union SELECT '' , 'Aucun' ", False)

            ' Today's date goes into the DateMES data source as ddMMyyyy.
            oForm.DataSources.UserDataSources.Item("DateMES").Value = Format(Now, "ddMMyyyy")

            frmAssistantMiseEnService_LoadModeles(FormUID)
            frmAssistantMiseEnService_LoadUsers(FormUID)
            ' Navigation starts disabled, and the address fields are read-only.
            oForm.Items.Item("bSuivant").Enabled = False
            oForm.Items.Item("bPrecedent").Enabled = False
            oForm.Items.Item("tAdr1").Enabled = False
            oForm.Items.Item("tAdr2").Enabled = False
            oForm.Items.Item("tAdr3").Enabled = False
            oForm.Items.Item("tCP").Enabled = False
            oForm.Items.Item("tVille").Enabled = False

            ' These shared references let other routines reach the filter label, filter box,
            ' selection grid, info text and refresh button without looking them up again.
            lNomFiltreItem = oForm.Items.Item("lNomFiltre")
            lNomFiltre = lNomFiltreItem.Specific

            tFiltreItem = oForm.Items.Item("tFiltre")
            tFiltre = tFiltreItem.Specific

            ZeGrid = oForm.Items.Item("gSelection").Specific
            ' The grid allows only one selected row at a time.
            ZeGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single

            tInfosItem = oForm.Items.Item("tInfos")
            tInfos = tInfosItem.Specific

            bActualise = oForm.Items.Item("bActualise")

            ' For short-term rental, the end date becomes editable and the listed items move so
            ' that they show from pane 3 onward. tDemande and cDemande are pinned to pane 1 alone.
            ' Selection is forced to "E", and focus goes to tFiltre before cTypeSelec is disabled,
            ' so the disabled combo never holds focus.
            Select Case pTypeContrat
                Case enTypeContrat.LocationCourteDuree
                    oForm.Items.Item("tDateFIN").Enabled = True
                    oForm.Items.Item("30").FromPane = 3
                    oForm.Items.Item("37").FromPane = 3
                    oForm.Items.Item("39").FromPane = 3
                    oForm.Items.Item("51").FromPane = 3
                    oForm.Items.Item("55").FromPane = 3
                    oForm.Items.Item("33").FromPane = 3
                    oForm.Items.Item("53").FromPane = 3
                    oForm.Items.Item("60").FromPane = 3

                    oForm.Items.Item("tFrequQte").FromPane = 3
                    oForm.Items.Item("cFrequUnit").FromPane = 3
                    oForm.Items.Item("cTypeDoc").FromPane = 3
                    oForm.Items.Item("tJourGen").FromPane = 3
                    oForm.Items.Item("cSouche").FromPane = 3
                    oForm.Items.Item("cTermEchu").FromPane = 3
                    oForm.Items.Item("tAlerteTex").FromPane = 3
                    oForm.Items.Item("tAlerteDat").FromPane = 3
                    oForm.Items.Item("bPrevisu").FromPane = 3

                    oForm.Items.Item("tDemande").FromPane = 1
                    oForm.Items.Item("cDemande").FromPane = 1
                    oForm.Items.Item("tDemande").ToPane = 1
                    oForm.Items.Item("cDemande").ToPane = 1


                    CType(oForm.Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Select("E", SAPbouiCOM.BoSearchKey.psk_ByValue)

                    oForm.Items.Item("tFiltre").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("cTypeSelec").Enabled = False
            End Select

        Catch ex As Exception
            ' Any failure is reported in the status bar with its stack trace; the form may already
            ' be open and partly set up, and the UID counter stays incremented.
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

End Module
