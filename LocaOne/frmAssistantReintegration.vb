' Drives a stock-reintegration wizard form in SAP Business One: it builds the form from an XML
' definition, lets the user pick either one service contract ("CS") or several equipment cards
' ("FE") in the gSelection grid, and on confirmation hands the equipment over to an internal
' customer. frmAssistantReintegration_ItemEvent routes UI events to the handlers. Row presses
' enable bSuivant and fill tInfos, and bSuivant asks for confirmation before calling ValidationCS
' or ValidationFE according to cTypeObjet. Both validations run in one DI transaction: they unlink
' the equipment cards, reassign them, write event rows, terminate or rewrite the affected
' contracts, and register everything in a cancellation object whose Save returns the operation
' number. After the commit they can open frmSelectionModeleContrat to print an amendment, then
' correct the service contract next key and close the wizard.
Imports System.Xml
Imports SBOCOMUI = SAPbouiCOM

Module frmAssistantReintegration

    ''' <summary>
    ''' Running counter appended to the form UID in Load. It only grows, so each wizard opened in
    ''' the session gets a distinct UID: first IXVINOR_FAsRIN0, then IXVINOR_FAsRIN1, and so on.
    ''' </summary>
    Public IXVINOR_FAssRIN_Count As Integer
    ''' <summary>
    ''' Number of panes in the wizard. bSuivant_Click compares PaneLevel to it, and with a value of
    ''' 1 the first press of bSuivant on pane 1 already goes to the confirmation step.
    ''' </summary>
    Private Const frmAssistantReintegration_NbEcran As Integer = 1 'Nombre d'ecran(s) de la form (non indispensable)
    Public frmAssistantReintegration_NumDoc As String
    Public frmAssistantReintegration_CardCode As String
    Public frmAssistantReintegration_TypeDocSource As String
    Public frmAssistantReintegration_ReqSql As String

    ''' <summary>
    ''' Shared by all open wizard instances: gSelection_ItemPressed reassigns it to the tInfos edit
    ''' text of whichever form was pressed last, before writing the details into it.
    ''' </summary>
    Public tInfos As SAPbouiCOM.EditText
    Public frmAssistantReintegration_NumOp As Integer  ' IL faut le mettre ici car on a en a besoin aussi pour le "frmAssistantReintegration_ValidationCS"


    ''' <summary>
    ''' Entry point for item events of this form. pFormUID selects the instance, so the same
    ''' handlers serve every copy opened by Load. pBubbleEvent is never changed here, so no event is
    ''' blocked.
    ''' </summary>
    Public Sub frmAssistantReintegration_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SBOCOMUI.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Select Case pEvent.ItemUID
                    Case "cTypeObjet"
                        frmAssistantReintegration_LoadSelect(pFormUID)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "gSelection"
                        frmAssistantReintegration_gSelection_ItemPressed(pFormUID, pEvent)
                    Case "bSuivant" : frmAssistantReintegration_bSuivant_Click(pFormUID)
                    Case "bPrecedent" : frmAssistantReintegration_bPrecedent_Click(pFormUID)
                End Select
            ' The filter button reacts to et_CLICK, not et_ITEM_PRESSED. Passing Nothing as the
            ' column means no column header triggered the filter, unlike a header press in
            ' gSelection_ItemPressed, which passes the column UID.
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Select Case pEvent.ItemUID
                    Case "bfiltrer" : frmAssistantReintegration_bFiltre_Click(pFormUID, Nothing)
                End Select
            ' A double-click on the grid is a shortcut for bSuivant. It only runs when bSuivant is
            ' enabled, which gSelection_ItemPressed does once at least one row is selected.
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                If pEvent.ItemUID = "gSelection" Then
                    If SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled Then frmAssistantReintegration_bSuivant_Click(pFormUID)
                End If
            ' Saves the layout settings under the "LocaOne" key when the form closes. Load reads
            ' them back through FormXMLLoadSettings before creating the form, so both calls must
            ' use the same key.
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                LorriNo.SBOTools.FormSaveSettings("LocaOne", pFormUID, True, False)
        End Select
    End Sub

    ''' <summary>
    ''' Creates a new wizard instance. It first requires the de-link item group from row 1 of the
    ''' parameters table. When that value is 0 the user is told and no form is created; otherwise
    ''' the value is stored in LorriNo.SBOTools.oItemGroupsDeLink before the form is built.
    ''' </summary>
    Public Sub frmAssistantReintegration_Load()
        Dim newForm As SAPbouiCOM.Form
        Dim FormUID As String

        Dim oXmlDoc As New XmlDocument

        Try
            ' GetByKey positions the user table object on the row with code "1", so the field read
            ' on the next line comes from that row.
            SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").GetByKey("1")
            If SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_GrpDelnk").Value = 0 Then
                SBOapp.MessageBox("Le paramètre obligatoire ""Groupe utilisé pour delink"" n'est pas renseigné. Exécution de l'assistant impossible.")
                Exit Sub
            Else
                LorriNo.SBOTools.oItemGroupsDeLink = SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_GrpDelnk").Value
            End If

            ' The UID is taken before the counter is increased, so the number in the UID equals
            ' the count of wizards opened before this one.
            FormUID = "IXVINOR_FAsRIN" & IXVINOR_FAssRIN_Count.ToString
            IXVINOR_FAssRIN_Count = IXVINOR_FAssRIN_Count + 1 ' + 1 a chaque fois qu'une forme est ouverte


            oXmlDoc.Load(AppPath & ("frmAssRIN.srf"))

            ' Image paths in the form file point to a fixed folder. The string replace redirects
            ' them to AppPath so the pictures load from the application folder.
            oXmlDoc.InnerXml = oXmlDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
            'Change the form's UID
            oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUID

            ' Settings saved by a previous close are merged into the XML before LoadBatchActions
            ' creates the form, since the XML no longer affects the form once it exists.
            LorriNo.SBOTools.FormXMLLoadSettings("LocaOne", oXmlDoc, True, False)
            SBOapp.LoadBatchActions(oXmlDoc.InnerXml)

            '-------------------------------------------------------------------------------------------
            newForm = SBOforms.Item(FormUID)

            ' With a single pane, the forward button starts as "Terminer" and stays disabled until
            ' a grid row is picked. bPrecedent has nothing to go back to.
            newForm.Items.Item("bSuivant").Enabled = False
            CType(SBOforms.Item(FormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            newForm.Items.Item("bPrecedent").Enabled = False

            ' The operation date defaults to today in ddMMyyyy form. The validations refuse to run
            ' if the user empties it.
            newForm.DataSources.UserDataSources.Item("Date").Value = Format(Now(), "ddMMyyyy")

            ' cTypeObjet drives every later branch: "FE" means a reintegration of separate
            ' equipment cards, and any other value is handled as a contract reintegration. CS is
            ' preselected.
            CType(newForm.Items.Item("cTypeObjet").Specific, SAPbouiCOM.ComboBox).ValidValues.Add("CS", "Contrat de location")
            CType(newForm.Items.Item("cTypeObjet").Specific, SAPbouiCOM.ComboBox).ValidValues.Add("FE", "Fiche équipement")
            CType(newForm.Items.Item("cTypeObjet").Specific, SAPbouiCOM.ComboBox).Select("CS", SAPbouiCOM.BoSearchKey.psk_ByValue)



            newForm.Items.Item("bSuivant").Enabled = False
            newForm.Items.Item("bPrecedent").Enabled = False
            newForm.DataSources.UserDataSources.Item("Date").Value = Format(Now(), "ddMMyyyy")
            ' tInfos is read-only for the user; gSelection_ItemPressed fills it with the details
            ' of the selected rows.
            newForm.Items.Item("tInfos").Enabled = False

        Catch ex As Exception
            ' Any failure while building the form is only reported on the status bar. A form
            ' already created before the failure stays open.
            LorriNo.SBOTools.SetStatusBarMessage("LocaOne : frmAssistantReintegration_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub


    ''' <summary>
    ''' Handles a press in gSelection. A press on a column header (Row -1) runs the filter on that
    ''' column instead of selecting anything. A press on a data row selects it: in CS mode the
    ''' previous selection is cleared first, so only one contract can be chosen, while in FE mode
    ''' rows accumulate. Afterwards bSuivant follows the selection count, and tInfos either shows
    ''' the details of the selection or is emptied and hidden when nothing is selected.
    ''' </summary>
    Public Sub frmAssistantReintegration_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Dim j As Integer
        Dim gSelection As SAPbouiCOM.Grid
        Dim exstr As String
        Dim grid As SAPbouiCOM.Grid
        Dim sRows As SBOCOMUI.SelectedRows

        Try
            gSelection = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific
            ' Presses on the row-header column skip the selection step but still refresh bSuivant
            ' and tInfos below.
            If pEvent.ColUID <> "RowsHeader" Then
                If pEvent.Row = -1 Then
                    frmAssistantReintegration_bFiltre_Click(pFormUID, pEvent.ColUID)
                Else
                    If CType(SBOforms.Item(pFormUID).Items.Item("cTypeObjet").Specific, SAPbouiCOM.ComboBox).Selected.Value <> "FE" Then
                        gSelection.Rows.SelectedRows.Clear()
                    End If
                    ' In FE mode Add is applied on top of the existing selection, so pressing
                    ' several rows builds a multi-selection one row at a time.
                    gSelection.Rows.SelectedRows.Add(pEvent.Row)
                    ShowContratsConditionsSpecifics(gSelection.DataTable.GetValue(2, pEvent.Row))
                End If
            End If
            ' This is the only place bSuivant is enabled, and the double-click shortcut depends on
            ' it.
            If gSelection.Rows.SelectedRows.Count > 0 Then
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
            Else
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If

            ' grid and gSelection refer to the same grid item. sRows is read after the selection
            ' change above, so it includes the row just pressed.
            grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            sRows = grid.Rows.SelectedRows

            tInfos = SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific

            If sRows.Count <> 0 Then
                If CType(SBOforms.Item(pFormUID).Items.Item("cTypeObjet").Specific, SAPbouiCOM.ComboBox).Selected.Value <> "FE" Then
                    ' In CS mode only the first selected row, in selection order, is described,
                    ' using the contract number in column 0.
                    tInfos.Value = GetInfosContrat(grid.DataTable.GetValue(0, sRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))
                Else

                    ' In FE mode one line per selected card is built from column 0, each ended by
                    ' CR LF. Two selected cards therefore give two lines, with a line break after
                    ' the last one as well.
                    exstr = ""
                    For j = 0 To gSelection.Rows.SelectedRows.Count - 1
                        exstr = exstr + GetInfosFE((grid.DataTable.GetValue(0, sRows.Item(j, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & vbCr + vbLf
                    Next
                    tInfos.Value = exstr
                End If
                ' tInfos is visible only while at least one row is selected.
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = True
            Else
                tInfos.Value = String.Empty
                ' Focus is moved to numserie before tInfos is hidden, so the hidden item does not
                ' keep the focus.
                SBOapp.Forms.Item(pFormUID).Items.Item("numserie").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = False
            End If
        Catch ex As Exception
            LorriNo.SBOTools.SetStatusBarMessage("LocaOne : frmAssistantReintegration_gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Forward/finish button. With a pane count of 1 and the form on pane 1, it goes straight to
    ''' the final step. It builds a French confirmation text from the selection and shows it with
    ''' Oui/Non buttons. On Oui (return value 1) it calls the validation that matches cTypeObjet. On
    ''' Non nothing changes and the wizard stays open.
    ''' </summary>
    Public Sub frmAssistantReintegration_bSuivant_Click(ByVal pFormUID As String)
        Dim j As Integer
        Dim Foreignkey As String
        Dim grid As SAPbouiCOM.Grid
        Dim sRows As SBOCOMUI.SelectedRows

        ' bPrecedent is enabled before the pane test, so it is switched on even when the press
        ' goes to the confirmation step.
        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True
        ' This branch is only reached while PaneLevel is below the pane count. Moving onto the
        ' last pane relabels the button "Terminer".
        If SBOforms.Item(pFormUID).PaneLevel < frmAssistantReintegration_NbEcran Then
            SBOforms.Item(pFormUID).PaneLevel = SBOforms.Item(pFormUID).PaneLevel + 1
            If SBOforms.Item(pFormUID).PaneLevel = frmAssistantReintegration_NbEcran Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If
        Else
            grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            sRows = grid.Rows.SelectedRows

            If CType(SBOforms.Item(pFormUID).Items.Item("cTypeObjet").Specific, SAPbouiCOM.ComboBox).Selected.Value <> "FE" Then
                ' The variable named Foreignkey only holds the message text here. In CS mode the
                ' contract number comes from column 0 of the first selected row.
                Foreignkey = "Confirmez-vous la réintégration en stock des articles du contrat "
                ' le prendre dans le grid 
                Foreignkey = Foreignkey + "n°" & grid.DataTable.GetValue(0, sRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)).ToString() & " ?"
            Else
                ' In FE mode the message lists column 1 of each selected row, each followed by ",
                ' ". The Substring drops the final comma and space. For example, rows with values
                ' A1 and B2 give "… n° de série A1, B2 ?".
                Foreignkey = "Confirmez-vous la réintégration en stock des n° de série "

                For j = 0 To grid.Rows.SelectedRows.Count - 1
                    Foreignkey += grid.DataTable.GetValue(1, sRows.Item(j, SAPbouiCOM.BoOrderType.ot_SelectionOrder)) + ", "
                Next
                Foreignkey = Foreignkey.Substring(0, Foreignkey.Length - 2) + " ?"
            End If
            ' MessageBox returns the 1-based index of the clicked button, so 1 means "Oui". j is
            ' reused to hold this result.
            j = SBOapp.MessageBox(Foreignkey, , "Oui", "Non")
            If j = 1 Then
                ' cTypeObjet is read again here rather than passed along. Changing the combo
                ' between selection and confirmation therefore changes which validation runs.
                If CType(SBOforms.Item(pFormUID).Items.Item("cTypeObjet").Specific, SAPbouiCOM.ComboBox).Selected.Value <> "FE" Then
                    frmAssistantReintegration_ValidationCS(pFormUID)
                Else
                    frmAssistantReintegration_ValidationFE(pFormUID)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Steps one pane back and restores the "Suivant" caption. bPrecedent disables itself once pane
    ''' 1 is reached; at pane 1 or below a press only disables it.
    ''' </summary>
    Public Sub frmAssistantReintegration_bPrecedent_Click(ByVal pFormUID As String)
        If SBOforms.Item(pFormUID).PaneLevel > 1 Then
            SBOforms.Item(pFormUID).PaneLevel = SBOforms.Item(pFormUID).PaneLevel - 1
            CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Suivant"
            If SBOforms.Item(pFormUID).PaneLevel <= 1 Then
                SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
            End If
        Else
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Reintegrates every equipment card of the single selected contract. After the input checks it
    ''' opens a transaction and unlinks each card of the contract. Each card is then given to the
    ''' internal customer from the parameters table, with one EVTFE row logged per card. The
    ''' selected contract and every other contract sharing one of those cards are terminated, with
    ''' one EVTCS row each. All changes and the previous contract states are registered in a
    ''' clsAnnulReintegrationLD_CS object whose Save yields the operation number. Any failing step
    ''' rolls back and leaves the form open.
    ''' </summary>
    Public Sub frmAssistantReintegration_ValidationCS(ByVal pFormUID As String)
        Dim i As Integer
        Dim Foreignkey As String
        Dim clientInt As String
        Dim lstInsId1 As Collection
        Dim lstInsId2 As Collection
        Dim lstCSFE As Collection ' contient les FE délinkées
        Dim oCntr As SAPbobsCOM.ServiceContracts
        Dim oFE As SAPbobsCOM.CustomerEquipmentCards
        Dim retcode As Integer
        Dim errCode As Integer
        Dim SqlQuery As String = ""
        Dim rs As SAPbobsCOM.Recordset
        Dim rs2 As SAPbobsCOM.Recordset
        Dim grid As SAPbouiCOM.Grid
        Dim errDesc As String = ""

        lstInsId1 = New Collection
        lstInsId2 = New Collection
        lstCSFE = New Collection


        'Récup de la FE correspondant un CS

        Dim Objet As New clsAnnulReintegrationLD_CS
        ' Hcloture and Hdateterm keep, per contract ID string, the status and termination date a
        ' contract had before it was terminated here. They go to the cancellation object just
        ' before Save.
        Dim Hcloture As New Hashtable
        Dim Hdateterm As New Hashtable
        Dim colCS As New Collection

        Try
            LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS", 3)

            ' Both input checks run before any DI object or transaction is created, so leaving
            ' early changes nothing.
            If LorriNo.SBOTools.GetValEditText(pFormUID, "Date") = "" Then
                LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Date d'opération vide", 3)
                SBOapp.MessageBox("Veuillez renseigner la date de l'opération")
                Exit Sub
            End If

            ' The internal agency is only mandatory when GestionAgencesInternes is true. When it
            ' is false and no agency is chosen, the cards keep their current U_IXVINOR_AgenceInt
            ' value.
            If GestionAgencesInternes() Then
                If CType(SBOforms.Item(pFormUID).Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then
                    LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Agence interne non valide", 3)
                    SBOapp.MessageBox("Veuillez renseigner une agence interne")
                    Exit Sub
                End If
            End If

            rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oFE = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            oCntr = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            Dim newForm As SAPbouiCOM.Form
            Dim oItems As SAPbouiCOM.Items

            newForm = SBOforms.Item(pFormUID)
            oItems = newForm.Items
            grid = CType(oItems.Item("gSelection").Specific, SAPbouiCOM.Grid)


            'On prend le client qui aura en charge les Fe réintégrées 

            SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").GetByKey(1)
            ' U_ClientInt of parameter row 1, trimmed. Every reintegrated card is reassigned to
            ' this customer.
            clientInt = Trim(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_ClientInt").Value.ToString())

            LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : ClientInt=" & clientInt, 4)

            ' Takes the contract ID from column 0 of the first selected row in row order.
            ' GetDataTableRowIndex maps the grid row to its DataTable row, which can differ from
            ' the grid row. CInt then CStr gives a plain integer string such as 42, because it is
            ' pasted into SQL without quotes.
            Foreignkey = CStr(CInt(grid.DataTable.GetValue(0, grid.GetDataTableRowIndex(grid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))))

            'le ContractId est "gardé" avant qu'on procede à l'annulation

            If checkServicesCallsOnCS(Foreignkey.ToString) Then
                LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Validation impossible, un appel de service existe sur ce contrat", 3)
                SBOapp.MessageBox("Validation impossible, un appel de service existe sur ce contrat")
                Exit Sub
            End If
            ' The service-call check has already run, so a contract with a service call is refused
            ' without any change. From here on, every exit path has to end the transaction.
            LorriNo.SBOTools.StartTransaction()


            'Récuparation du CS correspondant

            'Ajout de l'element Délinkage des FE + avenant d'annulation doivent rester atomique
            'on recupere tout d abord les FE associés au CS 
            rs.DoQuery("SELECT insID FROM CTR1 WHERE ContractID=" & Foreignkey)
            ' The selected contract is registered first, then each of its cards as it is read.
            ' lstInsId1 keeps the raw insID values for the unlink and update loops.
            Objet.AddElements(Foreignkey, clsAnnulation.enTypeElement.ContratDeService)

            While rs.EoF = False
                Objet.AddElements(rs.Fields("insID").Value.ToString, clsAnnulation.enTypeElement.FicheEquipement)
                'on empile les FE 
                lstInsId1.Add(rs.Fields("insID").Value)

                rs.MoveNext()
            End While
            ' on recupere une copie de ces noSeries
            ObsaTix.Objets.CopyCol(lstInsId1, colCS) 'En faite lstInsId1 va etre detruites si on Find d' ou la création de l'objet clone   

            ' On recupere les autres contrats associé aux FE pour gerer les cloture de tous ces contrats
            ' On rajoute les contrat si la fe est contenue deux fois dans le meme contrat
            rs.DoQuery("SELECT ContractID FROM CTR1 WHERE insID IN (SELECT insID FROM CTR1 WHERE ContractID=" & Foreignkey & ") group by contractID")

            ' The query above returns each contract that holds at least one card of the selected
            ' contract, once each thanks to the group by, and it always includes the selected
            ' contract itself. For example, contract 10 with cards 100 and 101, where card 101 is
            ' also on contract 20, gives contracts 10 and 20, and both are terminated later.
            While rs.EoF = False
                Objet.AddElements(rs.Fields("ContractID").Value.ToString, clsAnnulation.enTypeElement.ContratDeService)
                lstInsId2.Add(rs.Fields("ContractID").Value) 'ce sont des contrats
                rs.MoveNext()
            End While


            ' htepmp maps each of those contract IDs to the full list of insIDs on its lines, e.g.
            ' 10 → 100, 101 and 20 → 101, 102. It is filled before any card is unlinked.
            Dim htepmp As New Hashtable
            Dim colTemp As Collection
            For Each sIdContract As String In lstInsId2
                colTemp = New Collection
                rs.DoQuery("select * from CTR1 where ContractID=" & sIdContract)
                While rs.EoF = False
                    colTemp.Add(rs.Fields("InsID").Value.ToString)
                    rs.MoveNext()
                End While
                htepmp.Add(sIdContract, colTemp)
            Next
            Objet.CorrespondanceCSRIN_FE = htepmp

            'Traitement des FE : délinkage des FE
            LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Délinkage des FE", 4)
            ' Every card is unlinked before any card is updated. The first failure rolls back the
            ' whole transaction, including unlinks already done. lstCSFE collects the cards
            ' unlinked so far.
            For Each i In lstInsId1
                If LorriNo.SBOTools.UnLinkCustomerEquipmentCard(i) = False Then
                    LorriNo.SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRéintégrationStock_ValidationCS : Erreur lors du UnLink de la FE " & i.ToString & " : " & LorriNo.SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                    LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    LorriNo.SBOTools.AddLog("frmAssistantRéintégrationStock_ValidationCS : RollBack effectué", 3)
                    Exit Sub
                Else
                    lstCSFE.Add(i)
                End If
            Next

            '-- Traitement des FE : (affectation au client interne)
            LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Traitement des FE (affectation au client interne)", 4)


            For Each i In lstInsId1 'je parcoure toutes les FE
                LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Traitement de la FE " & i.ToString, 5)
                ' The card is reloaded after the unlink, so the update starts from its current
                ' state.
                oFE.GetByKey(i)

                oFE.CustomerCode = clientInt ' on reaffecte la propriété de la FE au client interne
                'ajout agence interne


                If CType(newForm.Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing = False Then
                    oFE.UserFields.Fields.Item("U_IXVINOR_AgenceInt").Value = CType(newForm.Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected.Value
                End If
                ' U_IXVINOR_DmdRestitu is set to "N" on every reintegrated card.
                oFE.UserFields.Fields.Item("U_IXVINOR_DmdRestitu").Value = "N"
                ' Update returns 0 on success. On any other code the DI error is fetched for the
                ' message and the transaction is rolled back.
                retcode = oFE.Update()

                If retcode <> 0 Then
                    SBOcomp.GetLastError(errCode, errDesc)
                    LorriNo.SBOTools.SetStatusBarMessage("LocaOne : Impossible de réaffecter un equipement au client interne ! Err#" & errCode.ToString & ":" & errDesc, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    LorriNo.SBOTools.AddLog("frmAssistantRéintégrationStock_ValidationCS : RollBack effectué", 3)
                    Exit Sub
                Else
                    LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Traitement de la FE " & i.ToString & " : Reaffectation au client interne réussie", 5)
                End If

                'Ajout de l'evènement dans la table IXVINOR_LOCAONE_EVTFE
                LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Traitement de la FE " & i.ToString & " : Ajout de l'enregistrement dans la table évènement", 5)

                ' The new Code and Name both equal max(Code as integer) + 1 over the event table,
                ' computed in the same statement, or '0' when the table is empty. For example,
                ' existing codes 3 and 9 give '10'. Codes therefore have to stay numeric for the
                ' cast to work.
                SqlQuery = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) " & _
                            "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & i.ToString & ", "

                ' U_CardCode is the card's customer after the reassignment, i.e. the internal
                ' customer. Text values go through StrClean before being wrapped in single quotes.
                SqlQuery += "'" & ObsaTix.Objets.StrClean(oFE.CustomerCode) & "', "
                ' U_Date and U_Heure hold the moment of the insert (yyyyMMdd and HHmm), while
                ' U_Date1 holds the operation date entered in the form.
                SqlQuery += "'" & Format(Date.Now, "yyyyMMdd") & "',"
                SqlQuery += "'" & Format(Date.Now, "HHmm") & "',"
                ' U_Nature is 7 for both the card events and the contract events written by this
                ' wizard.
                SqlQuery += "7,"
                SqlQuery += "'" & Format(CType(newForm.DataSources.UserDataSources.Item("Date").Value, Date), "yyyyMMdd") & "',"
                ' U_Libelle1 takes the form's Commentair field; U_Libelle2 to U_Libelle4 are left
                ' empty.
                SqlQuery += "'" & ObsaTix.Objets.StrClean(newForm.DataSources.UserDataSources.Item("Commentair").Value.ToString) & "',"
                SqlQuery += "'',"
                SqlQuery += "'',"
                SqlQuery += "'',"
                SqlQuery += "'" & ObsaTix.Objets.StrClean(SBOcomp.UserName) & "',"
                SqlQuery += "'" & ObsaTix.Objets.StrClean(My.Computer.Name) & "',"
                ' U_ContractID is the selected contract on every card row.
                SqlQuery += Foreignkey.ToString
                ' contractid
                SqlQuery += " FROM [@IXVINOR_LOCAONE_EVTFE]"

                LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : " & SqlQuery, 6)


                rs2.DoQuery(SqlQuery)

                ' Called once per card, right after its insert and inside the same transaction;
                ' keep the pair together if the insert moves.
                Objet.AddLastEvtFE()
            Next
            '-- Traitement des contrats:

            LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Traitement des contrats (maj du statut à Terminé)", 4)

            ' lstInsId2 holds raw recordset values, and For Each converts each one to Integer.
            ' Contracts that are already terminated are skipped entirely: they get no history
            ' entry, no update and no event row.
            For Each contractid As Integer In lstInsId2
                LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Traitement du contrat " & contractid.ToString, 5)
                ' A contract that cannot be loaded is skipped without a message.
                If oCntr.GetByKey(contractid) Then
                    If oCntr.Status <> SAPbobsCOM.BoSvcContractStatus.scs_Terminated Then
                        ' The previous status and termination date are stored before they are
                        ' overwritten, keyed by the contract ID string.
                        Hcloture.Add(contractid.ToString, oCntr.Status)
                        Hdateterm.Add(contractid.ToString, oCntr.TerminationDate)
                        oCntr.Status = SAPbobsCOM.BoSvcContractStatus.scs_Terminated
                        ' The termination date becomes the contract's end date, not the operation
                        ' date from the form.
                        oCntr.TerminationDate = oCntr.EndDate
                        oCntr.Update()

                        ' Success is judged through GetLastErrorCode rather than the return value
                        ' of Update.
                        If SBOcomp.GetLastErrorCode <> 0 Then
                            LorriNo.SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRéintégrationStock_Validation : Impossible de modifier le contrat " & contractid.ToString & " : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            LorriNo.SBOTools.AddLog("frmAssistantRéintégrationStock_ValidationCS : RollBack effectué", 3)
                            Exit Sub
                        Else
                            LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Traitement du contrat " & contractid.ToString & " : Cloture réussie", 5)
                            LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Traitement du contrat " & contractid.ToString & " : Ajout de l'enregistrement dans la table évènement", 5)

                            'On garde aussi le status du contrat avant écrasement pour historique
                            SqlQuery = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " & _
                                                "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & contractid.ToString & ", "
                            ' Same numbering and field layout as the EVTFE row, but U_ContractID
                            ' is the terminated contract and U_CardCode is that contract's
                            ' customer.
                            SqlQuery += "'" & ObsaTix.Objets.StrClean(oCntr.CustomerCode) & "', "
                            SqlQuery += "'" & Format(Date.Now, "yyyyMMdd") & "',"
                            SqlQuery += "'" & Format(Date.Now, "HHmm") & "',"
                            SqlQuery += "7,"
                            SqlQuery += "'" & Format(CType(newForm.DataSources.UserDataSources.Item("Date").Value, Date), "yyyyMMdd") & "',"
                            SqlQuery += "'" & ObsaTix.Objets.StrClean(newForm.DataSources.UserDataSources.Item("Commentair").Value.ToString) & "',"
                            SqlQuery += "'',"
                            SqlQuery += "'',"
                            SqlQuery += "'',"
                            SqlQuery += "'" & ObsaTix.Objets.StrClean(SBOcomp.UserName) & "',"
                            SqlQuery += "'" & ObsaTix.Objets.StrClean(My.Computer.Name) & "'"
                            SqlQuery += " FROM [@IXVINOR_LOCAONE_EVTCS]"
                            LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : " & SqlQuery, 6)
                            rs2.DoQuery(SqlQuery)
                            Objet.AddLastEvtCS()
                        End If



                    End If
                End If
            Next



            '--- Edition du document
            LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Proposition d'edition du document ", 5)
            ' ResetParam runs here, before Save and before the document parameters below are set.
            frmSelectionModeleContrat.ResetParam()
            Objet.CorrespondanceCSRIN_Status = Hcloture
            Objet.CorrespondanceCSRIN_TermDate = Hdateterm

            ' Save runs inside the transaction. Its operation number goes to the module field and
            ' to UpdateActivity before the commit, so a failure in either still rolls everything
            ' back through the catch.
            frmAssistantReintegration_NumOp = Objet.Save()
            UpdateActivity(pFormUID, frmAssistantReintegration_NumOp)
            ' From the commit on, the reintegration is final: declining the document or a failure
            ' in the next steps no longer undoes it.
            LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

            Dim grid1 As SAPbouiCOM.Grid
            Dim sRows1 As SBOCOMUI.SelectedRows
            grid1 = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            sRows1 = grid1.Rows.SelectedRows

            If SBOapp.MessageBox("Voulez-vous générer le document ""Avenant de Réintégration en Stock""?", , "Oui", "Non") = 1 Then


                ' le prendre dans le grid 
                LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Edition du document ", 4)
                ' For the amendment, the customer is taken from column 1 of the first selected
                ' row, and the contract from column 0 of the same row.
                frmSelectionModeleContrat.CardCode = CStr(grid1.DataTable.GetValue(1, sRows1.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))

                frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                frmSelectionModeleContrat.PrefixDoc = "Av_Reint"
                'Operation 
                frmSelectionModeleContrat.Operation = Objet.NumOperation

                frmSelectionModeleContrat.insID = Nothing
                ' insID receives every card of the contract in order.
                ' CorrespondanceInsIDContractID maps each card to the selected contract ID, e.g.
                ' 100 → "10" and 101 → "10".
                ReDim frmSelectionModeleContrat.insID(lstInsId1.Count())
                Dim k As Integer = 0
                frmSelectionModeleContrat.CorrespondanceInsIDContractID = New Hashtable

                For Each Ins As Integer In lstInsId1
                    frmSelectionModeleContrat.insID(k) = Ins
                    frmSelectionModeleContrat.CorrespondanceInsIDContractID.Add(Ins, grid1.DataTable.GetValue(0, sRows1.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)).ToString())
                    k = k + 1
                Next

                frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
            Else
                LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Pas d'édition du document", 5)
            End If

            LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Corrige le prochain numéro de contrat de service", 5)
            ' The next service contract key is corrected after the commit. A failure here only
            ' produces a message, because the reintegration is already saved.
            If LorriNo.SBOTools.CorrectServiceContractNextKey = False Then
                LorriNo.SBOTools.SetStatusBarMessage("LocaOne : " & LorriNo.SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                SBOapp.MessageBox("La réintégration a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.")
            Else
                LorriNo.SBOTools.SetStatusBarMessage("LocaOne : Réintégration effectuée.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                SBOapp.MessageBox("Réintégration effectuée.")
            End If

            LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Fermeture de la fenêtre de l'assistant", 5)
            ' The wizard closes on success only; every early exit above leaves it open for a new
            ' attempt.
            newForm.Close()
        Catch ex As Exception
            LorriNo.SBOTools.SetStatusBarMessage("LocaOne : frmAssistantReintegration_ValidationCS : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            ' Rolls back only while a transaction is open. An exception before StartTransaction or
            ' after the commit leaves the database as it is.
            If LorriNo.SBOTools.InTransaction = True Then LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            LorriNo.SBOTools.AddLog("frmAssistantRéintégrationStock_ValidationCS : RollBack effectué", 3)
        End Try
    End Sub

    ''' <summary>
    ''' Reintegrates the equipment cards selected in the grid, which may come from several
    ''' contracts. Each contract holding one of them either loses all its cards and is terminated,
    ''' or keeps other cards and is updated so that those remaining cards are on it again. Cards are
    ''' unlinked, reassigned and logged as in ValidationCS. The cancellation object receives, per
    ''' contract, which cards left it. The whole change runs in one transaction and is rolled back
    ''' on the first failure.
    ''' </summary>
    Public Sub frmAssistantReintegration_ValidationFE(ByVal pFormUID As String)
        Dim i As Integer
        Dim Foreignkey As String
        Dim clientInt As String
        Dim lstInsId1 As Collection
        Dim lstInsId2 As Collection ' contient les contrats concernés par les FE
        Dim lstCSFE As Collection ' contient les FE délinkées

        Dim oCntr As SAPbobsCOM.ServiceContracts
        Dim hContractId As Hashtable ' contrats qui conservent des FE non réintégrées, avec la liste de ces FE
        Dim lstInsId As Collection
        Dim lsttemp As Collection
        Dim insIDReint As Integer

        Dim oFE As SAPbobsCOM.CustomerEquipmentCards
        Dim retcode As Integer
        Dim errCode As Integer
        Dim SqlQuery As String
        Dim rs As SAPbobsCOM.Recordset
        Dim rs2 As SAPbobsCOM.Recordset
        Dim grid As SAPbouiCOM.Grid
        Dim sRows As SBOCOMUI.SelectedRows
        Dim errDesc As String = ""
        lstInsId1 = New Collection
        lstCSFE = New Collection
        lstInsId2 = New Collection
        hContractId = New Hashtable


        'Récup de la FE correspondant un CS

        Dim Objet As New clsAnnulReintegrationLD_FE
        ' ContratID  Liste de ifeID ( n numero de serie)
        Dim lstCorrespondanceRINCSFE_FE As New Hashtable
        ' Partial contracts map to the reintegrated cards that left them, while fully emptied
        ' contracts map to all of their cards. The status and termination date tables keep the
        ' values replaced by a termination.
        Dim lstCorrespondanceRINCSPartielles_FE As New Hashtable
        Dim lstCorrespondanceRINStatus As New Hashtable
        Dim lstCorrespondanceRINTermDate As New Hashtable
        Try


            LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationFE", 3)


            If LorriNo.SBOTools.GetValEditText(pFormUID, "Date") = "" Then
                LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Date d'opération vide", 3)
                SBOapp.MessageBox("Veuillez renseigner la date de l'opération")
                Exit Sub
            End If

            If GestionAgencesInternes() Then
                If CType(SBOforms.Item(pFormUID).Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then
                    LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Agence interne non valide", 3)
                    SBOapp.MessageBox("Veuillez renseigner une agence interne")
                    Exit Sub
                End If
            End If

            rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oFE = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            oCntr = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            Dim newForm As SAPbouiCOM.Form
            Dim oItems As SAPbouiCOM.Items

            newForm = SBOforms.Item(pFormUID)
            oItems = newForm.Items
            grid = CType(oItems.Item("gSelection").Specific, SAPbouiCOM.Grid)


            'On prend le client qui aura en charge les Fe réintégrées 

            SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").GetByKey(1)
            clientInt = Trim(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_ClientInt").Value.ToString())

            LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : ClientInt=" & clientInt, 4)


            ' Two SQL texts are built together from the selected insIDs in column 0. FirstPart
            ' finds the contracts that hold a selected card; SecondPart finds, on those same
            ' contracts, the cards that were not selected.
            Dim FirstPart As String = "SELECT ContractID FROM CTR1 WHERE insID IN ("
            Dim SecondPart As String = "SELECT ContractID, insid FROM CTR1 WHERE insID Not IN ("
            For i = 0 To grid.Rows.SelectedRows.Count - 1
                Objet.AddElements(grid.DataTable.GetValue(0, grid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)).ToString(), clsAnnulation.enTypeElement.FicheEquipement)

                lstInsId1.Add(grid.DataTable.GetValue(0, grid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)).ToString())

                ' CInt turns each grid value into a plain integer before it is pasted into the IN
                ' list.
                FirstPart += CInt(grid.DataTable.GetValue(0, grid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))).ToString() & ", "
                SecondPart += CInt(grid.DataTable.GetValue(0, grid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))).ToString() & ", "
            Next

            ' Substring drops the trailing ", ". With cards 12 and 15, FirstPart becomes "SELECT
            ' ContractID FROM CTR1 WHERE insID IN (12, 15) ". SecondPart becomes "SELECT
            ' ContractID, insid FROM CTR1 WHERE insID Not IN (12, 15) and ContractID in(" followed
            ' by FirstPart and ") ".
            FirstPart = FirstPart.Substring(0, FirstPart.Length - 2) + ") "
            SecondPart = SecondPart.Substring(0, SecondPart.Length - 2) + ") and ContractID in(" & FirstPart & ") "
            ' The group by yields each affected contract once. Each one is registered in the
            ' cancellation object and collected as a string in lstInsId2.
            rs.DoQuery(FirstPart + " group by ContractID")

            While rs.EoF = False
                Objet.AddElements(rs.Fields("ContractID").Value.ToString, clsAnnulation.enTypeElement.ContratDeService)
                Foreignkey = CStr(rs.Fields("ContractID").Value)
                lstInsId2.Add(Foreignkey)

                ' The service-call check runs on every affected contract before the transaction
                ' starts. A single contract with a service call therefore blocks the whole
                ' reintegration without any database change.
                If checkServicesCallsOnCS(Foreignkey.ToString) Then
                    LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Validation impossible, un appel de service existe sur ce contrat", 3)
                    SBOapp.MessageBox("Validation impossible, un appel de service existe sur ce contrat")
                    Exit Sub
                End If
                rs.MoveNext()
            End While


            LorriNo.SBOTools.StartTransaction()

            'Dans le cas d'une reintegration, avant d'annuler les avenants en cours,
            'il faut récupérer les FE annulées dans l'avenant par rapport au FE reintegré
            frmSelectionModeleContrat.ResetParam()


            'on vérifie que ce sont des contrats de location avant annulation 
            rs.DoQuery(FirstPart.Replace("SELECT ContractID", "SELECT InsID,ContractID ") + " And ContractID in (select ContractID from OCTR where SrvcType='R' AND cntrcType ='S' and (Status='T' or EndDate<'" + Format(Now, "yyyyMMdd hh:mm:ss") + "') and OCTR.U_TypeLoc='L') group by insID, ContractID")
            ' The Replace turns FirstPart into an InsID, ContractID query restricted by the OCTR
            ' subquery. The resulting map, used by the amendment document, is built here after
            ' ResetParam and is not rebuilt at the document step.
            frmSelectionModeleContrat.CorrespondanceInsIDContractID = New Hashtable
            While rs.EoF = False

                frmSelectionModeleContrat.CorrespondanceInsIDContractID.Add(rs.Fields("InsID").Value, rs.Fields("ContractID").Value)
                rs.MoveNext()
            End While

            ' SecondPart returns each remaining, unselected card of an affected contract, which is
            ' registered in the cancellation object and collected per contract ID string in
            ' hContractId. An existing list is taken out, extended and put back. For example, with
            ' card 100 selected, contract 10 holding 100 and 101, and contract 20 holding only
            ' 100, the result is {"10": [101]}; contract 20 has no entry because nothing remains
            ' on it.
            rs.DoQuery(SecondPart + " group by ContractID, insid")
            While rs.EoF = False
                Objet.AddElements(rs.Fields("InsID").Value.ToString, clsAnnulation.enTypeElement.FicheEquipement)
                Foreignkey = CStr(rs.Fields("ContractID").Value)
                insIDReint = (rs.Fields("InsID").Value)
                'Cle Existe
                If hContractId.ContainsKey(Foreignkey) Then
                    lstInsId = hContractId.Item(Foreignkey)
                    hContractId.Remove(Foreignkey)
                Else
                    lstInsId = New Collection
                End If
                lstInsId.Add(insIDReint)
                hContractId.Add(Foreignkey, lstInsId)
                rs.MoveNext()
            End While

            ' For each partial contract, lists its lines minus the remaining cards, i.e. the
            ' reintegrated cards leaving it. The list starts with -1 so every ID can be prefixed
            ' with ", " and the NOT IN list is never empty. For example, "… ContractID ='10' and
            ' insId not in(-1, 101)" returns 100, stored as {"10": ["100"]}.
            For Each cle As String In hContractId.Keys
                'Recuperation des listes associés a ces cles dans la hashtable1 qui sont corresspondants a FE
                SqlQuery = "Select * from CTR1 where ContractID ='" + cle.ToString + "' and insId not in(-1"
                lsttemp = New Collection
                For Each idFE As Integer In hContractId.Item(cle)

                    SqlQuery = SqlQuery + ", " + idFE.ToString
                Next
                rs.DoQuery(SqlQuery + ")")
                While rs.EoF = False


                    lsttemp.Add(rs.Fields("InsID").Value.ToString)
                    rs.MoveNext()
                End While


                lstCorrespondanceRINCSPartielles_FE.Add(cle, lsttemp)
            Next
            Objet.CorrespondanceCSPartiels_FE = lstCorrespondanceRINCSPartielles_FE

            ' Contracts absent from hContractId lose all their cards, so for these the full card
            ' list is stored instead. Continuing the example, this gives {"20": ["100"]}.
            For Each cle As String In lstInsId2
                'Recuperation des listes associés a ces cles dans la hashtable1 qui sont corresspondants a FE 
                If hContractId.ContainsKey(cle) = False Then
                    lsttemp = New Collection
                    rs.DoQuery("select * from CTR1 where ContractID=" & cle)

                    While rs.EoF = False
                        lsttemp.Add(rs.Fields("InsID").Value.ToString)
                        rs.MoveNext()
                    End While

                    lstCorrespondanceRINCSFE_FE.Add(cle, lsttemp)
                End If
            Next
            Objet.CorrespondanceCSRIN_FE = lstCorrespondanceRINCSFE_FE

            'Traitement des FE (délinkage des FE)
            LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Délinkage des FE", 4)
            ' As in ValidationCS, every card is unlinked before any update, and the first failure
            ' rolls back everything. Here the items of lstInsId1 are strings, which For Each
            ' converts to Integer.
            For Each i In lstInsId1
                If LorriNo.SBOTools.UnLinkCustomerEquipmentCard(i) = False Then
                    LorriNo.SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRéintégration_ValidationFE : Erreur lors du UnLink de la FE " & i.ToString & " : " & LorriNo.SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                    LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    LorriNo.SBOTools.AddLog("frmAssistantRéintégration_ValidationFE : RollBack effectué", 3)
                    Exit Sub
                Else
                    lstCSFE.Add(i)
                End If
            Next

            'Traitement des FE (affectation au client interne)
            LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Traitement des FE (affectation au client interne)", 4)
            For Each i In lstInsId1
                LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Traitement de la FE " & i.ToString, 5)
                oFE.GetByKey(i)

                ' Right after the unlink, the card's entry is removed from
                ' colBackupLinkCustomerEquipmentCard under its ID string.
                LorriNo.SBOTools.colBackupLinkCustomerEquipmentCard.Remove(i.ToString())

                oFE.CustomerCode = clientInt
                'ajout agence interne

                If CType(newForm.Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing = False Then
                    oFE.UserFields.Fields.Item("U_IXVINOR_AgenceInt").Value = CType(newForm.Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected.Value
                End If
                oFE.UserFields.Fields.Item("U_IXVINOR_DmdRestitu").Value = "N"

                retcode = oFE.Update()

                If retcode <> 0 Then
                    SBOcomp.GetLastError(errCode, errDesc)
                    LorriNo.SBOTools.SetStatusBarMessage("LocaOne : Impossible de réaffecter un equipement au client interne ! Err#" & errCode.ToString & ":" & errDesc, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    LorriNo.SBOTools.AddLog("frmAssistantRéintégration_ValidationFE : RollBack effectué", 3)
                    Exit Sub
                Else
                    LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Traitement de la FE " & i.ToString & " : Reaffectation au client interne réussie", 5)
                End If
                'Ajout de l'evènement dans la table IXVINOR_LOCAONE_EVTFE
                LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Traitement de la FE " & i.ToString & " : Ajout de l'enregistrement dans la table évènement", 5)

                SqlQuery = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) " & _
                            "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & i.ToString & ", "

                SqlQuery += "'" & ObsaTix.Objets.StrClean(oFE.CustomerCode) & "', "
                SqlQuery += "'" & Format(Date.Now, "yyyyMMdd") & "',"
                SqlQuery += "'" & Format(Date.Now, "HHmm") & "',"
                SqlQuery += "7,"
                SqlQuery += "'" & Format(CType(newForm.DataSources.UserDataSources.Item("Date").Value, Date), "yyyyMMdd") & "',"
                SqlQuery += "'" & ObsaTix.Objets.StrClean(newForm.DataSources.UserDataSources.Item("Commentair").Value.ToString) & "',"
                SqlQuery += "'',"
                SqlQuery += "'',"
                SqlQuery += "'',"
                SqlQuery += "'" & ObsaTix.Objets.StrClean(SBOcomp.UserName) & "',"
                SqlQuery += "'" & ObsaTix.Objets.StrClean(My.Computer.Name) & "',"
                ' U_ContractID stays empty here because the selected cards can belong to several
                ' contracts; the contract events below carry the contract IDs.
                SqlQuery += "''"
                ' contractid
                SqlQuery += " FROM [@IXVINOR_LOCAONE_EVTFE]"

                LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : " & SqlQuery, 6)


                rs2.DoQuery(SqlQuery)

                Objet.AddLastEvtFE()

            Next


            'Dans le cas d'une reintegration  , avant d'annuler les avenants en cours , il faut récupérer les FE annulées 
            'dans l'avenant par rapport au FE reintegrée

            LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Traitement des contrats (maj du statut à Terminé)", 4)

            ' Each affected contract is either terminated, when hContractId has no entry for it,
            ' or rewritten with its remaining cards. Unlike ValidationCS, the current status is
            ' not tested before terminating.
            For Each contractid As Integer In lstInsId2

                LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Traitement du contrat " & contractid.ToString, 5)
                If oCntr.GetByKey(contractid) Then
                    If hContractId.ContainsKey(oCntr.ContractID.ToString) = False Then
                        ' s'il n'y a plus de FE partielle, le contrat passe au statut terminé
                        LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Le contrat " & contractid.ToString & " n'a plus de FE =>Passage au status terminé", 4)

                        ' History is keyed by oCntr.ContractID as a string, the same key form used
                        ' in hContractId.
                        lstCorrespondanceRINStatus.Add(oCntr.ContractID.ToString, oCntr.Status)
                        lstCorrespondanceRINTermDate.Add(oCntr.ContractID.ToString, oCntr.TerminationDate)
                        oCntr.Status = SAPbobsCOM.BoSvcContractStatus.scs_Terminated
                        oCntr.TerminationDate = oCntr.EndDate
                        oCntr.Update()

                        If SBOcomp.GetLastErrorCode <> 0 Then
                            LorriNo.SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRéintégration_ValidationFE : Impossible de modifier le contrat " & contractid.ToString & " : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            LorriNo.SBOTools.AddLog("frmAssistantRéintégration_ValidationFE : RollBack effectué", 3)
                            Exit Sub
                        Else
                            LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Traitement du contrat " & contractid.ToString & " : Cloture réussie", 5)
                            LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Traitement du contrat " & contractid.ToString & " : Ajout de l'enregistrement dans la table évènement", 5)

                            'On garde aussi le status du contrat avant écrasement pour historique
                            SqlQuery = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " & _
                                                "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & contractid.ToString & ", "
                            SqlQuery += "'" & ObsaTix.Objets.StrClean(oCntr.CustomerCode) & "', "
                            SqlQuery += "'" & Format(Date.Now, "yyyyMMdd") & "',"
                            SqlQuery += "'" & Format(Date.Now, "HHmm") & "',"
                            SqlQuery += "7,"
                            SqlQuery += "'" & Format(CType(newForm.DataSources.UserDataSources.Item("Date").Value, Date), "yyyyMMdd") & "',"
                            SqlQuery += "'" & ObsaTix.Objets.StrClean(newForm.DataSources.UserDataSources.Item("Commentair").Value.ToString) & "',"
                            SqlQuery += "'',"
                            SqlQuery += "'',"
                            SqlQuery += "'',"
                            SqlQuery += "'" & ObsaTix.Objets.StrClean(SBOcomp.UserName) & "',"
                            SqlQuery += "'" & ObsaTix.Objets.StrClean(My.Computer.Name) & "'"
                            SqlQuery += " FROM [@IXVINOR_LOCAONE_EVTCS]"
                            LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : " & SqlQuery, 6)
                            rs2.DoQuery(SqlQuery)
                            Objet.AddLastEvtCS()

                        End If

                    Else
                        'Cle Existe
                        ' Ici on réintègre au contrat les FE qui n'ont pas été réintégrées

                        LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Le contrat " & contractid.ToString & " possedè encore des FE =>ajout des FE non réintégrées", 4)
                        ' The contract is switched to the serial number contract type, and its
                        ' lines are filled from OINS for each remaining card.
                        lstInsId = hContractId.Item(oCntr.ContractID.ToString)

                        oCntr.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber
                        Dim SqlSelectFE As String
                        ' With remaining cards 101 and 104, the query reads "… WHERE InsID
                        ' in(101,104)" once the trailing comma is cut.
                        SqlSelectFE = "SELECT InternalSN, ItemCode, ItemName, ItemGroup, manufSN,InsID FROM OINS WHERE InsID in("
                        For it As Integer = 1 To lstInsId.Count
                            SqlSelectFE = SqlSelectFE + lstInsId.Item(it).ToString + ","
                        Next
                        rs.DoQuery(SqlSelectFE.Substring(0, SqlSelectFE.Length - 1) + ")")
                        While rs.EoF = False
                            LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : contrat :=" & contractid.ToString & " ; Ajout de la FE insID :=" & rs.Fields("InsId").Value.ToString, 4)

                            'on supprime tt simplement la FE qui sera réintégrée du stack delinker
                            If LorriNo.SBOTools.colBackupLinkCustomerEquipmentCard.Contains(rs.Fields("InsId").Value.ToString) Then LorriNo.SBOTools.colBackupLinkCustomerEquipmentCard.Remove(rs.Fields("InsId").Value.ToString())
                            ' Each remaining card has just been dropped from
                            ' colBackupLinkCustomerEquipmentCard, guarded by Contains because
                            ' removing a missing key from a Collection throws. The first card is
                            ' written into the current line, and Lines.Add is called only when
                            ' another row follows, so no empty line is left at the end.
                            oCntr.Lines.InternalSerialNum = rs.Fields("InternalSN").Value
                            oCntr.Lines.ItemCode = rs.Fields("ItemCode").Value
                            oCntr.Lines.ItemName = rs.Fields("ItemName").Value
                            oCntr.Lines.ItemGroup = rs.Fields("ItemGroup").Value
                            oCntr.Lines.ManufacturerSerialNum = rs.Fields("manufSN").Value
                            rs.MoveNext()
                            If rs.EoF = False Then oCntr.Lines.Add()
                        End While

                        ' Here the return value of Update is checked, and a non-zero code rolls
                        ' back the transaction.
                        If oCntr.Update() <> 0 Then
                            SBOcomp.GetLastError(errCode, errDesc)
                            LorriNo.SBOTools.SetStatusBarMessage("LocaOne : Impossible de modifier le contrat de service de location ! Err#" & errCode.ToString & ":" & errDesc, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            LorriNo.SBOTools.AddLog("frmAssistantRéintégration_ValidationFE : RollBack effectué", 3)
                            Exit Sub
                        Else
                            LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : mise à jour du contrat " & contractid.ToString & " effectuée avec succés", 5)
                            ' After a successful rewrite, the contract's entry is removed from
                            ' colBackupLinkServiceContract under its ID string.
                            LorriNo.SBOTools.colBackupLinkServiceContract.Remove(contractid.ToString())
                        End If
                    End If
                End If
            Next
            ' The status and termination date tables contain only the contracts terminated above.
            Objet.CorrespondanceCSRIN_Status = lstCorrespondanceRINStatus
            Objet.CorrespondanceCSRIN_TermDate = lstCorrespondanceRINTermDate


            '--- Edition du document

            LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Proposition d'edition du document ", 5)
            ' The grid and its selection are read again before Save; the same selection that drove
            ' the validation supplies the customer for the document.
            grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            sRows = grid.Rows.SelectedRows
            frmAssistantReintegration_NumOp = Objet.Save()
            UpdateActivity(pFormUID, frmAssistantReintegration_NumOp)
            LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
            If SBOapp.MessageBox("Voulez-vous générer le document ""Avenant de Réintégration en Stock""?", , "Oui", "Non") = 1 Then


                LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Edition du document ", 4)
                ' In FE mode the customer is read from column 2, whereas ValidationCS reads column
                ' 1 of its grid.
                frmSelectionModeleContrat.CardCode = CStr(grid.DataTable.GetValue(2, sRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))
                frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                frmSelectionModeleContrat.PrefixDoc = "Av_Reint"
                'Operation 
                frmSelectionModeleContrat.Operation = Objet.NumOperation

                frmSelectionModeleContrat.insID = Nothing

                ' Only the insID array is filled here; CorrespondanceInsIDContractID was already
                ' built earlier, inside the transaction.
                ReDim frmSelectionModeleContrat.insID(lstInsId1.Count())
                Dim k As Integer = 0

                For Each Ins As Integer In lstInsId1

                    frmSelectionModeleContrat.insID(k) = Ins

                    k = k + 1

                Next

                frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)

            Else
                LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Pas d'édition du document", 5)
            End If

            LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Corrige le prochain numéro de contrat de service", 5)
            ' As in ValidationCS, the next-key correction and the closing of the form happen after
            ' the commit, and a correction failure only produces a message.
            If LorriNo.SBOTools.CorrectServiceContractNextKey = False Then
                LorriNo.SBOTools.SetStatusBarMessage("LocaOne : " & LorriNo.SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                SBOapp.MessageBox("La réintégration a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.")
            Else
                LorriNo.SBOTools.SetStatusBarMessage("LocaOne : Réintégration effectuée.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                SBOapp.MessageBox("Réintégration effectuée.")
            End If

            LorriNo.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Fermeture de la fenêtre de l'assistant", 5)
            newForm.Close()
        Catch ex As Exception
            LorriNo.SBOTools.SetStatusBarMessage("LocaOne : frmAssistantReintegration_ValidationFE : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            ' Rolls back only while the transaction is open; the log line below is written in
            ' every case.
            If LorriNo.SBOTools.InTransaction = True Then LorriNo.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            LorriNo.SBOTools.AddLog("frmAssistantRéintégration_ValidationFE : RollBack effectué", 3)
        End Try
    End Sub
End Module
