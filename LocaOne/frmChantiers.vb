' Maintains site records in the user table [@IXVINOR_Chantiers] through a SAP Business One form:
' each site has a code, a name, three address lines, a postcode, a city, a country and a customer
' code. BeforeItemEvent takes over the main button and the delete button, and dispatches by form
' mode to create, update or find. MenuEvent maps the record menus to the Move routines, Nouveau
' and Recherche, and ItemEvent handles the customer picker and reloads after the code picker
' closes. Every routine reads and writes row 0 of the form's data table "IXVINOR_Chan", then calls
' SearchClient to refresh the shown customer name. When another form opens this one with a
' customer code, Parent_FormUID records it, and Creer hands the new site code back to that form
' and closes.
Imports LorriNo.SBOTools
Imports ObsaTix.Objets

Module frmChantiers

    Public IXVINOR_FParm_Count As Int32
    ''' <summary>
    ''' Holds the UID of the form that asked for a new site. It is set only by frmChantiers_Load
    ''' when both a parent UID and a customer code are given, and it is cleared by
    ''' frmChantiers_Creer after the callback. As a module field it is shared by every open instance
    ''' of this form.
    ''' </summary>
    Private Parent_FormUID As String


#Region "Champs utilisés"
    ' =====================================================================================================================================================
    '                                                                                CHAMPS UTILISES
    ' =====================================================================================================================================================
    '
    ' FORM SAP B1 FRMCHANTIERS
    ' FormType '60511'
    '
    '
    ' [@IXVINOR_CHANTIERS]
    '	   Code
    '	   U_Nom
    '	   U_Adr1
    '	   U_Adr2
    '	   U_Adr3
    '	   U_CP
    '	   U_CodeCli
    '	   U_Ville
    '      U_Pays
    '
    '
    ' =====================================================================================================================================================
#End Region

    ' =====================================================================================================================================================
    '                                                                                EVENEMENTS FORMULAIRE Chantiers
    ' =====================================================================================================================================================

    ' =====================================================================================================================================================
    '   Routine:     Sub frmChantiers_BeforeItemEvent
    '   Trigger:     Form ItemEvent
    ' =====================================================================================================================================================
    Sub frmChantiers_BeforeItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        ' Item "1" is handled in only three modes, which cannot hold at once. In any other mode
        ' the press bubbles on to SAP unchanged.
        If pEvent.ItemUID = "1" Then
            Dim mode As Integer = SBOforms.Item(pFormUID).Mode

            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                'ON MODIFIE LE Chantier
                frmChantiers_Modifier(pFormUID)
                ' Clearing pBubbleEvent stops SAP's own processing of the press, so the record is
                ' written only by the SQL in frmChantiers_Modifier.
                pBubbleEvent = False
            End If

            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
                'ON RECHERCHE LE Chantier
                frmChantiers_Rechercher(pFormUID)
                pBubbleEvent = False
            End If

            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                'ON CREE LE Chantier
                frmChantiers_Creer(pFormUID)
                pBubbleEvent = False
            End If
        End If

        ' A delete is allowed only when the site name appears in none of five tables: equipment
        ' cards (location field), quotations, orders, deliveries and invoices. Usage is matched on
        ' the name U_Nom, not on the code.
        If pEvent.ItemUID = "bDelete" AndAlso pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
            Dim nom As String = SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").GetValue("U_Nom", 0)

            Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)


            'Est ce que le chantier est utilisé dans une fiche équipement
            oRS.DoQuery("Select 1 from OINS where OINS.instLction='" & StrClean(nom) & "'")
            ' Each later query runs only while the previous one found nothing. After the chain,
            ' EoF is true only if all five lookups came back empty, and a single recordset is
            ' enough to carry the result.
            If oRS.EoF Then
                'Est ce que le chantier est utilisé dans une offre de vente
                oRS.DoQuery("Select 1 from OQUT where U_IXVINOR_Chantier='" & StrClean(nom) & "'")
            End If

            'Est ce que le chantier est utilisé dans une commande client
            If oRS.EoF Then
                oRS.DoQuery("Select 1 from ORDR where U_IXVINOR_Chantier='" & StrClean(nom) & "'")
            End If

            'Est ce que le chantier est utilisé dans une livraison client
            If oRS.EoF Then
                oRS.DoQuery("Select 1 from ODLN where U_IXVINOR_Chantier='" & StrClean(nom) & "'")
            End If

            'Est ce que le chantier est utilisé dans une facture client
            If oRS.EoF Then
                oRS.DoQuery("Select 1 from OINV where U_IXVINOR_Chantier='" & StrClean(nom) & "'")
            End If

            If Not oRS.EoF Then
                SBOapp.MessageBox("Impossible de supprimer ce chantier car il est utilisé.", 1, "Ok", "", "")
            Else
                ' MessageBox returns the 1-based index of the pressed button, so 1 means "Oui".
                ' Any other answer leaves the record in place.
                If SBOapp.MessageBox("Confirmez-vous la suppression du chantier?", 1, "Oui", "Non", "") = 1 Then
                    ' The row is removed by its Code from row 0 of the data table. Activating menu
                    ' 1281 then goes through MenuEvent to Recherche, which empties the form and
                    ' puts it into find mode.
                    oRS.DoQuery("Delete from [@IXVINOR_Chantiers] where Code = '" & StrClean(CStr(SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").GetValue("Code", 0))) & "'")

                    'recherche le Chantier suivant
                    SBOapp.Menus.Item("1281").Activate()

                    ' The name was read before the delete and the form reset, so the message can
                    ' still show it.
                    SBOapp.MessageBox("Le chantier " & nom & " a été supprimé.", 1, "Ok", "", "")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles the customer choose-from-list, the reload after the code picker closes, and the
    ''' saving of form settings on close. None of these cases changes pBubbleEvent.
    ''' </summary>
    Sub frmChantiers_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType

            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                Dim oCFL As SAPbouiCOM.ChooseFromListEvent
                Dim val As String
                ' The cast is valid here because the event type is et_CHOOSE_FROM_LIST.
                ' Choose-from-list UIDs other than CFL_Client are ignored.
                oCFL = pEvent
                val = oCFL.ChooseFromListUID

                If val = "CFL_Client" Then
                    frmChantiers_CFL_Client_event(pFormUID, oCFL)
                End If

            Case SAPbouiCOM.BoEventTypes.et_FORM_ACTIVATE
                ' PaneLevel 2 is the marker set by frmChantiers_Rechercher before it opens the
                ' code picker. When the form is activated again, the chosen code is loaded.
                ' frmChantiers_renseigne_chantier sets the pane back to 1, so later activations do
                ' not reload.
                If SBOforms.Item(pFormUID).PaneLevel <> 1 Then
                    frmChantiers_renseigne_chantier(pFormUID)
                End If

            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Saves the form's settings under "LocaOne". frmChantiers_Load reads them back
                ' through FormXMLLoadSettings.
                FormSaveSettings("LocaOne", pFormUID, True, False)

        End Select
    End Sub

    ' =====================================================================================================================================================
    '   Routine:     Sub frmChantiers_MenuEvent
    '   Trigger:     Form MenuEvent
    ' =====================================================================================================================================================
    Sub frmChantiers_MenuEvent(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef pBubbleEvent As Boolean)
        ' A menu event carries no form UID, so every case acts on whichever form is active when
        ' the menu fires.
        Dim sMenuID As String

        ' ENCODE MENU EVENT FOR HANDLING VIA CASE ROUTINE
        sMenuID = pEvent.MenuUID

        ' Each navigation case first offers to save a pending add or update, then loads another
        ' row. "1282" and "1281" reset the form for a new record or a search.
        Select Case sMenuID

            Case "1290"
                MoveFirst(SBOapp.Forms.ActiveForm.UniqueID)

            Case "1288"
                MoveNext(SBOapp.Forms.ActiveForm.UniqueID)

            Case "1289"
                MovePrevious(SBOapp.Forms.ActiveForm.UniqueID)

            Case "1291"
                MoveLast(SBOapp.Forms.ActiveForm.UniqueID)

            Case "1282"
                Nouveau(SBOapp.Forms.ActiveForm.UniqueID)

            Case "1281"
                Recherche(SBOapp.Forms.ActiveForm.UniqueID)


        End Select
    End Sub

    ' =====================================================================================================================================================
    '   Routine:     frmChantiers_Load
    '   Trigger:     utilisée pour charger le formulaire
    ' =====================================================================================================================================================
    Sub frmChantiers_Load(Optional ByVal pFormUID As String = Nothing, Optional ByVal cardCode As String = Nothing)
        ' EXTRACT FORM XML FROM EMBEDDED RESOURCE
        Dim xmlDoc As New System.Xml.XmlDocument
        ' Builds a fresh form instance from the .srf XML file, enables the record menus, fills the
        ' country list and picks the starting mode. Called without arguments, the form opens in
        ' find mode. With a parent UID and a customer code, it opens in add mode for that
        ' customer.
        Dim newFormUID As String

        Try

            ' Each opened instance gets its own UID from the counter. For example, a counter
            ' of 3 gives IXVINOR_Chant3 and leaves 4 for the next form.
            newFormUID = "IXVINOR_Chant" & IXVINOR_FAssGEL_Count.ToString
            IXVINOR_FAssGEL_Count += 1

            ' PARSE XML AND LOAD IN BATCH ACTIONS SO WE CAN ADD A USERDATASOURCE - IT'S PAINFUL I KNOW!
            xmlDoc.Load(AppPath & "frmChantiers.srf")


            ' The form's uid attribute is rewritten before loading so that each instance has a
            ' distinct UID. SAP refuses to load a second form with a UID that is already open.
            xmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = newFormUID


            ' Applies saved settings to the XML before the form is built, which pairs with
            ' FormSaveSettings in the FORM_CLOSE handler.
            FormXMLLoadSettings("LocaOne", xmlDoc, True, False)

            SBOapp.LoadBatchActions(xmlDoc.InnerXml)

            ' TEST FORM EXISTS
            Dim oForm As SAPbouiCOM.Form
            ' If the batch load did not create the form, this lookup throws and the Catch reports
            ' the error on the status bar.
            oForm = SBOforms.Item(newFormUID)


            'On affiche les menus de déplacements
            'Enable Menus
            oForm.EnableMenu("1290", True) ' Anfang - NICHT first customer
            oForm.EnableMenu("1289", True) ' Vorheriger
            oForm.EnableMenu("1288", True) ' Nächster
            oForm.EnableMenu("1291", True) ' Letzter
            oForm.EnableMenu("1282", True) ' Neu
            ' Find stays disabled at first because the default start is find mode. Recherche
            ' likewise disables this menu while the form is searching.
            oForm.EnableMenu("1281", False) ' Suche
            ' Fills the country combo and writes the default country into the data table before
            ' the mode is chosen.
            LoadPays(newFormUID)


            'on met le formulaire sur le premier onglet
            oForm.PaneLevel = 1

            ' There are three cases. With no parent the form searches. With a parent but no
            ' customer code, the mode from the XML is kept and Parent_FormUID is left as it was.
            ' With both, the form opens in add mode for that customer.
            If pFormUID Is Nothing Then
                'on est pas passé par un autre formulaire
                SBOforms.Item(newFormUID).Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
            Else
                If cardCode IsNot Nothing Then
                    'On creer un chantier pour un client
                    SBOforms.Item(newFormUID).Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE
                    ' frmChantiers_Creer reads this field to send the new site code back to the
                    ' calling form.
                    Parent_FormUID = pFormUID
                    'on masque les fleches de déplacement dans les enregistrements
                    SBOforms.Item(newFormUID).EnableMenu("1282", False)
                    SBOforms.Item(newFormUID).EnableMenu("1288", False)
                    SBOforms.Item(newFormUID).EnableMenu("1289", False)
                    SBOforms.Item(newFormUID).EnableMenu("1290", False)
                    SBOforms.Item(newFormUID).EnableMenu("1291", False)
                    'on met un client par defaut et on lock la zone
                    Dim oItem As SAPbouiCOM.Item
                    oItem = oForm.Items.Item("tCodeCli")
                    oForm.DataSources.DataTables.Item("IXVINOR_Chan").SetValue("U_CodeCli", 0, cardCode)
                    SearchClient(oForm.UniqueID)
                    oForm.ActiveItem = "tNomChan"
                    ' The customer code is written again after focus moves to tNomChan, so row 0
                    ' ends up holding cardCode whatever the focus change did. SearchClient has
                    ' already filled the customer name from the first write.
                    oForm.DataSources.DataTables.Item("IXVINOR_Chan").SetValue("U_CodeCli", 0, cardCode)
                    oItem.Enabled = False 'on passe le code client non modifiable
                    oItem = Nothing
                    oForm.Items.Item("bDelete").Enabled = False 'sinon la suppression est possible sur l'adresse cree
                End If
            End If

        Catch ex As Exception

            ' Any failure during loading is reported only on the status bar, and the form may be
            ' left partly set up.
            SetStatusBarMessage("LocaOne : frmChantiers_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

#Region "Sous Routines liées à la form"

    ''' <summary>
    ''' Copies the picked customer into U_CodeCli, or clears it when nothing was picked, then
    ''' refreshes the shown customer name.
    ''' </summary>
    Sub frmChantiers_CFL_Client_event(ByVal pFormUID As String, ByRef cflevent As SAPbouiCOM.ChooseFromListEvent)

        ' The form is frozen while its data changes. Both Try blocks catch every exception, so the
        ' unfreeze at the end is reached after an error too.
        SBOforms.Item(pFormUID).Freeze(True)

        Try
            ' SelectedObjects is Nothing when the picker is closed without a choice, and that case
            ' clears the customer. Otherwise the first column of the first selected row is used.
            ' If reading it fails, the inner Catch keeps the previous code.
            If Not cflevent.SelectedObjects Is Nothing Then
                Try
                    SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").SetValue("U_CodeCli", 0, cflevent.SelectedObjects.GetValue(0, 0))
                Catch ex As Exception

                End Try

            Else
                SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").SetValue("U_CodeCli", 0, "")
            End If
            ' Runs in both branches so that the name shown always follows U_CodeCli.
            SearchClient(pFormUID)


        Catch ex As Exception
            StatusBarSetText("LocaOne : frmChantiers_CFL_Client_event : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)

        End Try

        SBOforms.Item(pFormUID).Freeze(False)
    End Sub

    ''' <summary>
    ''' Loads the site whose code is in tcode, but only while the form is in find mode. This is the
    ''' step that follows the code picker, reached from frmChantiers_Rechercher or from the
    ''' FORM_ACTIVATE handler.
    ''' </summary>
    Sub frmChantiers_renseigne_chantier(ByVal pFormUID As String)
        If SBOforms.Item(pFormUID).Mode <> SAPbouiCOM.BoFormMode.fm_FIND_MODE Then Exit Sub

        Try
            Dim edittext As SAPbouiCOM.EditText = SBOforms.Item(pFormUID).Items.Item("tcode").Specific

            If edittext.Value.Trim = "" Then
                ' The filter code=-1 matches no row, because frmChantiers_Creer numbers codes from
                ' 0 upward. The table is emptied while keeping its columns bound to the form,
                ' which is why Nouveau and Recherche use the same query.
                SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").ExecuteQuery("select * from [@IXVINOR_Chantiers] where code=-1")
                SetStatusBarMessage("Pas de données trouvées", SAPbouiCOM.BoMessageTime.bmt_Medium, False)
            Else
                SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").ExecuteQuery("select * from [@IXVINOR_Chantiers] where code='" & StrClean(edittext.Value.Trim) & "'")

                ' The find menu is enabled only when a record was loaded. In both branches the
                ' form still ends in OK mode below.
                SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                SBOforms.Item(pFormUID).EnableMenu("1281", True)
            End If

            SearchClient(pFormUID)

            SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE

            SBOforms.Item(pFormUID).Items.Item("bDelete").Enabled = True
            ' Returning to pane 1 removes the "picker pending" marker, so the FORM_ACTIVATE
            ' handler does not run this load again.
            SBOforms.Item(pFormUID).PaneLevel = 1

        Catch ex As Exception
            SetStatusBarMessage("LocaOne : frmChantiers_renseigne_chantier(" & ex.Message & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)

        End Try
    End Sub

    ''' <summary>
    ''' Pane 2 marks that a picker is open, and ClickPicker then opens the choose-from-list on
    ''' tcode. If the picker does not take over as the active form, the code is loaded at once.
    ''' Otherwise the load happens when this form is activated again.
    ''' </summary>
    Sub frmChantiers_Rechercher(ByVal pFormUID As String)
        Try
            Dim oItems As SAPbouiCOM.Items = SBOforms.Item(pFormUID).Items

            SBOforms.Item(pFormUID).PaneLevel = 2

            CType(oItems.Item("tcode").Specific, SAPbouiCOM.EditText).ClickPicker()

            If SBOapp.Forms.ActiveForm.UniqueID = pFormUID Then
                frmChantiers_renseigne_chantier(pFormUID)
            End If
        Catch ex As Exception
            StatusBarSetText("LocaOne : frmChantiers_Creer : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)

        End Try
    End Sub

    ''' <summary>
    ''' The row to update is found by its code, so a new customer code or site name is saved
    ''' with the address.
    ''' </summary>
    Sub frmChantiers_Modifier(ByVal pFormUID As String)
        ' Writes every field back in one UPDATE. If no country is selected, the cast on the
        ' combo's Selected value throws, and the Catch reports the error with nothing written.
        Try
            Dim oItems As SAPbouiCOM.Items = SBOforms.Item(pFormUID).Items

            Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            Dim str As String
            Dim tNom As String = CType(oItems.Item("tNomChan").Specific, SAPbouiCOM.EditText).Value
            Dim tClient As String = CType(oItems.Item("tCodeCli").Specific, SAPbouiCOM.EditText).Value

            str = "UPDATE [@IXVINOR_Chantiers] set "
            str &= "U_Adr1='" & StrClean(GetValEditText(pFormUID, "tAdr1Chan")) & "', "
            str &= "U_Adr2='" & StrClean(GetValEditText(pFormUID, "tAdr2Chan")) & "', "
            str &= "U_Adr3='" & StrClean(GetValEditText(pFormUID, "tAdr3Chan")) & "', "
            str &= "U_CP='" & StrClean(GetValEditText(pFormUID, "tCodePost")) & "', "
            str &= "U_Ville='" & StrClean(GetValEditText(pFormUID, "tVille")) & "', "
            str &= "U_Pays='" & StrClean(CType(CType(SBOforms.Item(pFormUID).Items.Item("cPays").Specific, SAPbouiCOM.ComboBox).Selected, SAPbouiCOM.ValidValue).Value.ToString().Trim) & "', "
            str &= "U_Codecli = '" & StrClean(tClient) & "', U_Nom = '" & StrClean(tNom.ToString()) & "' "

            str &= "Where Code = '" & StrClean(GetValEditText(pFormUID, "tcode")) & "'"

            ' The UPDATE must run before UpdateFEs, because UpdateFEs reads the address back from
            ' the table by customer and name.
            oRs.DoQuery(str)

            'mise a jour des Fiches Equipements liées à l'adresse
            UpdateFEs(tClient, tNom)

            StatusBarSetText("LocaOne : Chantier Modifié avec succés ", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
            SBOforms.Item(pFormUID).Items.Item("bDelete").Enabled = True

            ' SAP's own handling of the button was cancelled, so the form is returned to OK mode
            ' here.
            SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE

        Catch ex As Exception

            StatusBarSetText("LocaOne : frmChantiers_Creer : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)

        End Try
    End Sub

    ''' <summary>
    ''' Creates a site after checking that a customer, a name and a country are given and that this
    ''' customer has no site with the same name. A child form passes the new code back to its parent
    ''' and closes. Otherwise the form stays on the new record in OK mode.
    ''' </summary>
    Sub frmChantiers_Creer(ByVal pFormUID As String)
        ' ******************************************************************
        ' Creation de la ligne chantier
        ' ******************************************************************
        Try
            Dim oItems As SAPbouiCOM.Items = SBOforms.Item(pFormUID).Items
            Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            Dim str As String
            Dim tNom As String = CType(oItems.Item("tNomChan").Specific, SAPbouiCOM.EditText).Value
            Dim tClient As String = CType(oItems.Item("tCodeCli").Specific, SAPbouiCOM.EditText).Value

            'Vérifie que les champs ne sont pas vides
            If tNom = "" Or tClient = "" Then
                SBOapp.MessageBox("Veuillez renseigner un client et un nom de Chantier", 1, "Ok", "", "")
            ElseIf CType(SBOforms.Item(pFormUID).Items.Item("cPays").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then
                SBOapp.MessageBox("Veuillez renseigner le pays du chantier", 1, "Ok", "", "")
            Else
                'Vérifie si cet Chantier existe deja
                str = "SELECT * FROM [@IXVINOR_Chantiers] where U_Codecli='" & StrClean(tClient) & "' AND U_Nom='" & StrClean(tNom) & "'"
                oRs.DoQuery(str)

                ' The pair of customer code and name identifies a site. A second site with the
                ' same name is refused only for the same customer.
                If oRs.EoF = False Then

                    SBOapp.MessageBox("Ce Chantier existe déja", 1, "Ok", "", "")
                Else

                    ' The new Code and Name come from the table's current maximum plus one. For
                    ' example, with integer codes 0 to 7 the query gives '8', and with an empty
                    ' table MAX is NULL, so COALESCE gives '0'. Every existing Code and Name must
                    ' convert to an integer, or the cast fails and the Catch reports it.
                    str = "INSERT INTO [@IXVINOR_Chantiers] ([code],Name,U_Nom,U_Adr1,U_Adr2,U_Adr3,U_CP,U_Ville, U_Pays, U_CodeCli) " & _
                    "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(Name as integer)+1),'0') as varchar(10)), "

                    str &= "'" & StrClean(tNom.ToString()) & "', "
                    str &= "'" & StrClean(GetValEditText(pFormUID, "tAdr1Chan")) & "', "
                    str &= "'" & StrClean(GetValEditText(pFormUID, "tAdr2Chan")) & "',"
                    str &= "'" & StrClean(GetValEditText(pFormUID, "tAdr3Chan")) & "',"
                    str &= "'" & StrClean(GetValEditText(pFormUID, "tCodePost")) & "',"
                    str &= "'" & StrClean(GetValEditText(pFormUID, "tVille")) & "',"
                    str &= "'" & StrClean(CType(CType(SBOforms.Item(pFormUID).Items.Item("cPays").Specific, SAPbouiCOM.ComboBox).Selected, SAPbouiCOM.ValidValue).Value.ToString().Trim) & "',"
                    str &= "'" & StrClean(tClient) & "'"

                    'sélection de la table
                    str &= " FROM [@IXVINOR_Chantiers]"

                    oRs.DoQuery(str)

                    StatusBarSetText("LocaOne : Chantier créé avec succés ", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)

                    'on teste si on est passé par un formulaire
                    If Not Parent_FormUID Is Nothing And FormExists(Parent_FormUID) Then

                        ' The new code is read back by customer and name, which identify one row
                        ' thanks to the duplicate check above.
                        oRs.DoQuery("SELECT [CODE] as code from [@IXVINOR_Chantiers] where U_Nom='" & StrClean(tNom.ToString()) & "' AND U_CodeCli='" & StrClean(tClient) & "'")

                        If oRs.EoF = False Then

                            ' The first 14 characters of the parent UID select the callback, so
                            ' "IXVINOR_FAsMES3" calls the service assistant. The parent UID must
                            ' be at least 14 characters long. A prefix that matches no case gets
                            ' no callback, but the form still closes.
                            Dim strSubstring As String = Parent_FormUID.Substring(0, 14)

                            Select Case strSubstring
                                Case "IXVINOR_FAsTRF"
                                    frmAssistantTransfert.frmAssistantTransfert_RenseigneAdresse(Nothing, Parent_FormUID, oRs.Fields.Item("code").Value.ToString())

                                Case "IXVINOR_FAsMES"
                                    frmAssistantMiseEnService.frmAssistantMiseEnService_RenseigneAdresse(Nothing, Parent_FormUID, oRs.Fields.Item("code").Value.ToString())

                                Case "IXVINOR_FAsDLo"
                                    frmAssistantDemandeLocPonc.frmAssistantDemandeLocPonc_RenseigneAdresse(Nothing, Parent_FormUID, oRs.Fields.Item("code").Value.ToString())

                                Case "IXVINOR_FAsDGE"
                                    frmAssistantDegelContrat.frmAssistantDegelContrat_RenseigneAdresse(Nothing, Parent_FormUID, oRs.Fields.Item("code").Value.ToString())

                            End Select

                            ' The field is cleared before closing. Because it is shared, a later
                            ' standalone instance would otherwise call back into the old parent.
                            Parent_FormUID = Nothing
                            'on ferme cette fenêtre de création
                            SBOforms.Item(pFormUID).Close()

                        End If

                    Else
                        'Creation classique de l'adresse depuis le gestionnaire LocaOne
                        SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE

                        ' Delete is enabled only now, because the form holds a saved record.
                        SBOforms.Item(pFormUID).Items.Item("bDelete").Enabled = True

                    End If

                End If
            End If

        Catch ex As Exception

            StatusBarSetText("LocaOne : frmChantiers_Creer : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)

        End Try
    End Sub

    ''' <summary>
    ''' Loads the lowest site code by integer value, after offering to save a pending add or update.
    ''' Unlike the next and previous steps it has no Try, so an error is passed up to the caller.
    ''' </summary>
    Sub MoveFirst(ByVal pFormUID As String)
        ' ******************************************************************
        '  on se place sur le premier enregistrement et on le charge dans la forme
        ' ******************************************************************

        'on test si on est en cours de création ou modification et on sauvegarde avant de bouger

        If SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
            ' "Oui" saves through the same routines as the main button, and any other answer
            ' discards the edits. The form's mode picks the routine, and the move happens either
            ' way.
            If SBOapp.MessageBox("Voulez-vous sauvegarder les informations du chantier?", 1, "Oui", "Non", "") = 1 Then
                Select Case SBOforms.Item(pFormUID).Mode
                    Case SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        frmChantiers_Modifier(pFormUID)

                    Case SAPbouiCOM.BoFormMode.fm_ADD_MODE
                        frmChantiers_Creer(pFormUID)

                End Select
            End If
        End If

        ' Focus moves to tAdr1Chan before the data table is reloaded.
        SBOforms.Item(pFormUID).Items.Item("tAdr1Chan").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").ExecuteQuery("select * from [@IXVINOR_Chantiers] where code = (select min(cast(code as integer)) from [@IXVINOR_Chantiers])")
        SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE

        SearchClient(pFormUID)

        SBOforms.Item(pFormUID).Items.Item("bDelete").Enabled = True
        SBOforms.Item(pFormUID).EnableMenu("1281", True)  'Enable Recherche
        SBOforms.Item(pFormUID).EnableMenu("1282", True)  'Enable Ajouter
    End Sub

    ''' <summary>
    ''' Steps to the next higher code by integer value and wraps to the lowest code after the last.
    ''' For example, with codes 5, 7 and 12 and 7 shown, the query gives 12, although in string
    ''' order "12" comes before "7".
    ''' </summary>
    Sub MoveNext(ByVal pFormUID As String)
        ' ******************************************************************
        '  on se place sur l'enregistrement suivant et on le charge dans la forme
        ' ******************************************************************

        'on test si on est en cours de création ou modification et on sauvegarde avant de bouger

        If SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
            If SBOapp.MessageBox("Voulez-vous sauvegarder les informations du chantier?", 1, "Oui", "Non", "") = 1 Then
                Select Case SBOforms.Item(pFormUID).Mode
                    Case SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        frmChantiers_Modifier(pFormUID)

                    Case SAPbouiCOM.BoFormMode.fm_ADD_MODE
                        frmChantiers_Creer(pFormUID)

                End Select
            End If
        End If

        SBOforms.Item(pFormUID).Items.Item("tAdr1Chan").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

        Try
            ' An empty form, such as after Nouveau or Recherche, first loads the lowest code as
            ' its starting point. The step below then moves on from that row.
            If SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").GetValue(0, 0).ToString() = "" Then
                SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").ExecuteQuery("select * from [@IXVINOR_Chantiers] where code = (select min(code) from [@IXVINOR_Chantiers])")
                SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
            End If

            Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The bound string is converted to an integer inside the SQL comparison. The code <>''
            ' filter keeps out rows with an empty code.
            oRs.DoQuery("select min(cast(code as integer)) as code from [@IXVINOR_CHANTIERS] where cast(code as integer)>'" & StrClean(SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").GetValue(0, 0).ToString) & "' and code <>''")
            If Not oRs.EoF Then
                SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").ExecuteQuery("select * from [@IXVINOR_Chantiers] where cast(code as integer) = '" & oRs.Fields.Item("code").Value.ToString() & "'")
            End If

            ' If the step loaded no row, the lowest code is reloaded, which gives the wrap from
            ' last to first.
            If oRs.EoF Or SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").GetValue(0, 0).ToString() = "" Then
                SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").ExecuteQuery("select * from [@IXVINOR_Chantiers] where code = (select min(cast(code as integer)) from [@IXVINOR_Chantiers])")
            End If

            SBOforms.Item(pFormUID).Freeze(False)

            ' OK mode is set both before and after SearchClient writes the customer name, so the
            ' form ends in OK mode whatever that write leaves.
            SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
            SearchClient(pFormUID)
            SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
            SBOforms.Item(pFormUID).Items.Item("bDelete").Enabled = True
            SBOforms.Item(pFormUID).EnableMenu("1281", True)  'Enable Recherche
            SBOforms.Item(pFormUID).EnableMenu("1282", True)  'Enable Ajouter
        Catch ex As Exception
            SetStatusBarMessage("LocaOne : Move next (" & ex.Message & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors MoveNext in the other direction. An empty form starts from the highest code, and
    ''' stepping below the lowest wraps to the highest. For example, with codes 5, 7 and 12 and 5
    ''' shown, no lower code exists, so 12 is loaded.
    ''' </summary>
    Sub MovePrevious(ByVal pFormUID As String)
        ' ******************************************************************
        '  on se place sur l'enregistrement précédent et on le charge dans la forme
        ' ******************************************************************

        'on test si on est en cours de création ou modification et on sauvegarde avant de bouger

        If SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
            If SBOapp.MessageBox("Voulez-vous sauvegarder les informations du chantier?", 1, "Oui", "Non", "") = 1 Then
                Select Case SBOforms.Item(pFormUID).Mode
                    Case SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        frmChantiers_Modifier(pFormUID)

                    Case SAPbouiCOM.BoFormMode.fm_ADD_MODE
                        frmChantiers_Creer(pFormUID)

                End Select
            End If
        End If

        SBOforms.Item(pFormUID).Items.Item("tAdr1Chan").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

        Try
            If SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").GetValue(0, 0).ToString() = "" Then
                SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").ExecuteQuery("select * from [@IXVINOR_Chantiers] where code = (select max(cast(code as integer)) from [@IXVINOR_Chantiers])")
            End If

            Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRs.DoQuery("select max(cast(code as integer)) as code from [@IXVINOR_CHANTIERS] where cast(code as integer)<'" & StrClean(SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").GetValue(0, 0).ToString) & "' and code <>''")
            If Not oRs.EoF Then
                SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").ExecuteQuery("select * from [@IXVINOR_Chantiers] where cast(code as integer) = '" & oRs.Fields.Item("code").Value.ToString() & "'")
            End If

            ' Here the fallback goes to the maximum code, the opposite end from MoveNext.
            If oRs.EoF Or SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").GetValue(0, 0).ToString() = "" Then
                SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").ExecuteQuery("select * from [@IXVINOR_Chantiers] where code = (select max(cast(code as integer)) from [@IXVINOR_Chantiers])")
            End If

            SBOforms.Item(pFormUID).Freeze(False)

            SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
            SearchClient(pFormUID)
            SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE

            SBOforms.Item(pFormUID).Items.Item("bDelete").Enabled = True
            SBOforms.Item(pFormUID).EnableMenu("1281", True)  'Enable Recherche
            SBOforms.Item(pFormUID).EnableMenu("1282", True)  'Enable Ajouter
        Catch ex As Exception
            SetStatusBarMessage("LocaOne : Move previous (" & ex.Message & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the highest code by integer value, after the same save offer as the other moves.
    ''' </summary>
    Sub MoveLast(ByVal pFormUID As String)
        ' ******************************************************************
        '  on se place sur le dernier enregistrement et on le charge dans la forme
        ' ******************************************************************

        'on test si on est en cours de création ou modification et on sauvegarde avant de bouger

        If SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
            If SBOapp.MessageBox("Voulez-vous sauvegarder les informations du chantier?", 1, "Oui", "Non", "") = 1 Then
                Select Case SBOforms.Item(pFormUID).Mode
                    Case SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        frmChantiers_Modifier(pFormUID)

                    Case SAPbouiCOM.BoFormMode.fm_ADD_MODE
                        frmChantiers_Creer(pFormUID)

                End Select
            End If
        End If

        SBOforms.Item(pFormUID).Items.Item("tAdr1Chan").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").ExecuteQuery("select * from [@IXVINOR_Chantiers] where cast(code as integer) = (select max(cast(code as integer)) from [@IXVINOR_Chantiers])")
        SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE

        SearchClient(pFormUID)
        SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        SBOforms.Item(pFormUID).Items.Item("bDelete").Enabled = True
        SBOforms.Item(pFormUID).EnableMenu("1281", True)  'Enable Recherche
        SBOforms.Item(pFormUID).EnableMenu("1282", True)  'Enable Ajouter
    End Sub

    ''' <summary>
    ''' Clears the form for a new site. The customer name is emptied through SearchClient, because
    ''' U_CodeCli is blank after the empty query.
    ''' </summary>
    Sub Nouveau(ByVal pFormUID As String)
        Dim formG As SAPbouiCOM.Form = SBOforms.Item(pFormUID)


        SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").ExecuteQuery("select * from [@IXVINOR_Chantiers] where code =-1")

        formG.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE

        SearchClient(pFormUID)

        ' Add mode is set again after SearchClient so the form stays in add mode. The add menu is
        ' disabled while a new site is being entered.
        formG.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE
        formG.Items.Item("bDelete").Enabled = False
        formG.EnableMenu("1281", True)  'Enable Recherche
        formG.EnableMenu("1282", False)  'Enable Ajouter

        ' The default country is written last, after the query that emptied the row.
        SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").SetValue("U_Pays", 0, "FR")

    End Sub

    ''' <summary>
    ''' Puts the form into search mode with an empty record. The user enters a code, and the main
    ''' button then reaches frmChantiers_Rechercher through BeforeItemEvent.
    ''' </summary>
    Sub Recherche(ByVal pFormUID As String)
        Dim formG As SAPbouiCOM.Form = SBOforms.Item(pFormUID)

        'on passe en mode recherche
        SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").ExecuteQuery("select * from [@IXVINOR_Chantiers] where code =-1")

        SBOforms.Item(pFormUID).Refresh()

        formG.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE

        SearchClient(pFormUID)

        formG.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
        ' There is no record to delete while searching, and the find menu stays off until a record
        ' is loaded.
        formG.Items.Item("bDelete").Enabled = False
        formG.EnableMenu("1281", False)  'Enable Recherche
        formG.EnableMenu("1282", True)  'Enable Ajouter

    End Sub

    ''' <summary>
    ''' Fills the country combo with code and name pairs from OCRY, then sets "FR" as the default
    ''' country in row 0.
    ''' </summary>
    Sub LoadPays(ByVal pFormUID As String)

        Try
            UI.ComboBox.LoadValidValuesByXML(pFormUID, "cPays", "select code, name from OCRY", False)
            SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").SetValue("U_Pays", 0, "FR")

        Catch ex As Exception
            SetStatusBarMessage("LocaOne : frmChantiers loadPays : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Copies a site's address onto each equipment card whose customer matches and whose
    ''' installation location equals the site name. A missing site row means no card is touched.
    ''' </summary>
    Sub UpdateFEs(ByVal tClient As String, ByVal tNom As String)
        Try

            Dim oCards As SAPbobsCOM.CustomerEquipmentCards = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim oRScli As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim str As String

            oRS.DoQuery("SELECT * FROM [@IXVINOR_Chantiers] where U_Nom='" & StrClean(tNom.ToString()) & "' AND U_CodeCli='" & StrClean(tClient) & "'")
            If oRS.EoF = False Then

                str = "SELECT InsID From OINS where customer='" & StrClean(tClient) & "' AND instLction ='" & StrClean(tNom.ToString()) & "'"
                oRScli.DoQuery(str)

                Do Until oRScli.EoF = True
                    ' A card that cannot be loaded by its ID is skipped. A failed Update is
                    ' reported on the status bar, and the loop goes on with the next card.
                    If oCards.GetByKey(CInt(oRScli.Fields.Item("InsID").Value.ToString())) Then

                        oCards.Street = oRS.Fields.Item("U_ADR1").Value.ToString
                        oCards.Block = oRS.Fields.Item("U_ADR2").Value.ToString
                        oCards.County = oRS.Fields.Item("U_ADR3").Value.ToString
                        oCards.ZipCode = oRS.Fields.Item("U_CP").Value.ToString
                        oCards.City = oRS.Fields.Item("U_Ville").Value.ToString
                        oCards.CountryCode = oRS.Fields.Item("U_Pays").Value.ToString

                        If oCards.Update() <> 0 Then
                            SetStatusBarMessage("LocaOne : frmChantiers UpdateFEs : " & SBOcomp.GetLastErrorDescription(), SAPbouiCOM.BoMessageTime.bmt_Long, True)
                        End If

                    End If
                    oRScli.MoveNext()
                Loop
            End If

        Catch ex As Exception
            SetStatusBarMessage("LocaOne : frmChantiers UpdateFEs : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    ''' <summary>
    ''' Shows the name of the customer held in U_CodeCli in the CardName user data source. A blank
    ''' code clears the name. A code with no match in OCRD leaves the name already shown unchanged.
    ''' </summary>
    Sub SearchClient(ByVal pformUID As String)
        'Affichage du nom du client
        Try
            Dim Rset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim val As String

            val = SBOforms.Item(pformUID).DataSources.DataTables.Item("IXVINOR_Chan").GetValue("U_CodeCli", 0)

            If val <> "" Then
                Rset.DoQuery("select CardName from OCRD where CardCode='" & StrClean(val) & "'")

                If Not Rset.EoF Then
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CardName").ValueEx = Rset.Fields.Item("CardName").Value
                End If
            Else
                SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CardName").ValueEx = ""

            End If

        Catch ex As Exception
            SetStatusBarMessage("LocaOne : SearchClient() : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)

        End Try
    End Sub

#End Region
End Module
