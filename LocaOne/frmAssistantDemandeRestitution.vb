' Drives a two-pane wizard that flags equipment cards as asked for return, either one card
' directly or several cards of one service contract. The combo "cTypeSelec" chooses the mode:
' value "E" works on a card picked in gSelection, and any other value works on a contract picked
' in gSelection plus the cards picked for it in gSelFe. ItemEvent routes every UI event; clicks
' keep the selections, the tInfos text and the Next button in step; bSuivant and bPrecedent move
' between panes. On confirmation, Validation calls DoValidationFE or DoValidationCS. Each one
' updates the cards, writes event rows and saves a cancellation record inside one transaction,
' then opens the amendment template selection.
Imports LorriNo
Imports ObsaTix.Objets

Partial Module frmAssistantDemandeRestitution

#Region "Constantes"

    Private Const frmAssistantDemandeRestitution_NbEcran As Integer = 2

#End Region

#Region "Variables"

    ''' <summary>
    ''' Set to the value returned by oAnnul.Save() in both validation paths and passed to
    ''' UpdateActivity; it keeps the number of the last saved operation until the next validation.
    ''' </summary>
    Public frmAssistantDemandeRestitution_NumOp As Integer 'Numéro de l'operation LocaOne
    Public IXVINOR_FAssREST_Count As Integer

    '--------------------------------------------------------------------------------------------------
    Public frmAssistantDemandeRestitution_ReqSqlFE As String = "select distinct OINS.insID as 'FE', OINS.itemCode as 'Code Article', OINS.itemName as 'Description article', OINS.internalSN as 'Numero de série', OINS.manufSN as 'Num. série fabric.',instLction as 'Lieu d''installation', customer as 'Code Client', custmrName as 'Intitulé Client', GroupName as 'Groupe du client' FROM OINS LEFT JOIN OCRD ON CardCode=customer LEFT JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode INNER JOIN CTR1 ON CTR1.InsID = OINS.InsID INNER JOIN OCTR ON CTR1.ContractID=OCTR.ContractID WHERE 1=1 AND OINS.Status='A' AND ISNULL(OINS.U_IXVINOR_DmdRestitu,'')<>'Y' And OCTR.SrvcType='R' and OCTR.U_TypeLoc='L'"
    ''' <summary>
    ''' Lists contracts with SrvcType 'R', U_TypeLoc 'L' and CntrcType 'S' that still have at least
    ''' one equipment card whose U_IXVINOR_DmdRestitu is not 'Y'. ISNULL makes cards with no value
    ''' in that field count as not yet flagged. Column 0 is the contract ID, which the click and
    ''' validation code read by position.
    ''' </summary>
    Public frmAssistantDemandeRestitution_ReqSqlCS As String = "SELECT ContractID AS 'Contrat', GroupName as 'Groupe du client', CstmrCode as 'Code Client', CstmrName as 'Nom Client', CntctCode as 'Contact', Descriptio as 'Description', StartDate as 'Du', EndDate as 'Au' FROM OCTR LEFT JOIN OCRD ON OCRD.CardCode=OCTR.CstmrCode LEFT JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode WHERE SrvcType='R' and OCTR.U_TypeLoc='L' and OCTR.CntrcType='S' and OCTR.ContractID IN (SELECT ContractID FROM CTR1 INNER JOIN OINS ON OINS.InsID=CTR1.InsID WHERE ISNULL(OINS.U_IXVINOR_DmdRestitu,'')<>'Y')"
    '--------------------------------------------------------------------------------------------------


    Private ContractID_AssRest As String

#End Region

    ''' <summary>
    ''' Only routes events and never changes pBubbleEvent, so SAP's own handling always goes on. A
    ''' combo change refreshes the list with no sort column. A double-click on either grid acts as
    ''' Next only while bSuivant is enabled, which stops the wizard from moving ahead with nothing
    ''' selected.
    ''' </summary>
    Public Sub frmAssistantDemandeRestitution_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Select Case pEvent.ItemUID
                    Case "cTypeSelec"
                        frmAssistantDemandeRestitution_RefreshList(pFormUID, Nothing)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "gSelection"
                        frmAssistantDemandeRestitution_gSelection_ItemPressed(pFormUID, pEvent)
                    Case "gSelFe"
                        frmAssistantDemandeRestitution_gSelFE_ItemPressed(pFormUID, pEvent)
                    Case "bSuivant"
                        frmAssistantDemandeRestitution_bSuivant_Click(pFormUID)
                    Case "bPrecedent"
                        frmAssistantDemandeRestitution_bPrecedent_Click(pFormUID)
                    Case "bfiltrer"
                        frmAssistantDemandeRestitution_bFiltre_Click(pFormUID, Nothing)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                If pEvent.ItemUID = "gSelection" AndAlso SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled Then
                    frmAssistantDemandeRestitution_bSuivant_Click(pFormUID)
                End If
                If pEvent.ItemUID = "gSelFe" AndAlso SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled Then
                    frmAssistantDemandeRestitution_bSuivant_Click(pFormUID)
                End If
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Saves the form's layout settings under "LocaOne" when the form closes.
                SBOTools.FormSaveSettings("LocaOne", pFormUID, True, False)
        End Select
    End Sub

    ''' <summary>
    ''' Handles clicks in the main grid. A header click (Row -1) reloads the list sorted on the
    ''' clicked column, and a row-header click changes nothing here. After any click, Next is
    ''' enabled only when a row is selected, gSelFe is reloaded for that selection and tInfos is
    ''' rebuilt.
    ''' </summary>
    Public Sub frmAssistantDemandeRestitution_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Dim Grid As SAPbouiCOM.Grid = CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)

            If pEvent.ColUID = "RowsHeader" Then
                'C'est un Click sur la sélection (cases à cocher)

            Else
                'C'est un click normal
                If pEvent.Row = -1 Then
                    'C'est un click sur le titre
                    frmAssistantDemandeRestitution_RefreshList(pFormUID, pEvent.ColUID)
                Else
                    'C'est un click sur un champ normal
                    Grid.Rows.SelectedRows.Clear()
                    ' The selection was cleared just above, so a click on a row always leaves that
                    ' single row as the only one selected; the main grid is single-select.
                    If Grid.Rows.IsSelected(pEvent.Row) Then
                        Grid.Rows.SelectedRows.Remove(pEvent.Row)
                    Else
                        Grid.Rows.SelectedRows.Add(pEvent.Row)
                        ' Passes the column-2 value of the clicked row as text; which column that
                        ' is depends on the query loaded into the grid.
                        ShowContratsConditionsSpecifics(CStr(Grid.DataTable.GetValue(2, pEvent.Row)))
                    End If
                End If
            End If

            ' LoadFE runs only when something is selected, so gSelFe keeps its old content after
            ' the selection is emptied, while Next is disabled.
            If Grid.Rows.SelectedRows.Count > 0 Then
                frmAssistantDemandeRestitution_LoadFE(pFormUID)
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
            Else
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If

            'Remplissage automatique du champ Commentaire :
            CType(SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific, SAPbouiCOM.EditText).Value = Renseigne_tInfos(pFormUID)

            ' Hides tInfos when Renseigne_tInfos returned an empty string, which happens when no
            ' row is selected or when an error stopped it before any text was added.
            If CType(SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific, SAPbouiCOM.EditText).Value = "" Then
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = False
            Else
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = True
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDemandeRestitution_gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Selects equipment rows in gSelFe. Header clicks are ignored, so this grid cannot be
    ''' re-sorted by clicking a column title.
    ''' </summary>
    Public Sub frmAssistantDemandeRestitution_gSelFE_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Dim Grid As SAPbouiCOM.Grid = CType(SBOforms.Item(pFormUID).Items.Item("gSelFe").Specific, SAPbouiCOM.Grid)

            If pEvent.ColUID = "RowsHeader" Then
                'C'est un Click sur la sélection (cases à cocher)

            Else
                'C'est un click normal
                If pEvent.Row <> -1 Then
                    'On ne fait rien si c'est un click sur le titre
                    'C'est un click sur un champ normal
                    If pEvent.Modifiers <> SAPbouiCOM.BoModifiersEnum.mt_CTRL Then
                        'La touche [Ctrl] n'est pas enfoncée
                        Grid.Rows.SelectedRows.Clear()
                    End If
                    ' Without Ctrl the selection was cleared above, so the click leaves only this
                    ' row selected. With Ctrl the click toggles this row inside the current
                    ' selection, which lets several cards be picked.
                    If Grid.Rows.IsSelected(pEvent.Row) Then
                        'Déselection d'une ligne
                        Grid.Rows.SelectedRows.Remove(pEvent.Row)
                    Else
                        'Sélection d'une ligne
                        Grid.Rows.SelectedRows.Add(pEvent.Row)
                    End If
                End If
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDemandeRestitution_gSelFE_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Either moves to the next pane or confirms and validates. Pane 2 (gSelFe) is used only when
    ''' the card grid holds a real first value and has more than one row. With an empty grid or a
    ''' single row the wizard goes straight from pane 1 to confirmation.
    ''' </summary>
    Public Sub frmAssistantDemandeRestitution_bSuivant_Click(ByVal pFormUID As String)
        Dim x, y As Integer
        Dim titre_msg As String
        Dim Grid As SAPbouiCOM.Grid
        Dim Rows As SAPbouiCOM.SelectedRows
        Dim Grid_Fe As SAPbouiCOM.Grid
        Dim Rows_Fe As SAPbouiCOM.SelectedRows

        ' Once Next has been pressed there is always a pane to go back to, or a confirmation to
        ' cancel, so Précédent is switched on first.
        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True

        Grid_Fe = SBOapp.Forms.Item(pFormUID).Items.Item("gSelFe").Specific
        ' An empty first cell means the card list has no usable data. A single row means there is
        ' nothing to choose, so the pane is skipped in both cases.
        If SBOforms.Item(pFormUID).PaneLevel < 2 AndAlso Not Grid_Fe.DataTable.GetValue(0, 0).ToString = "" AndAlso Not Grid_Fe.DataTable.Rows.Count = 1 Then
            SBOforms.Item(pFormUID).PaneLevel = SBOforms.Item(pFormUID).PaneLevel + 1
            If SBOforms.Item(pFormUID).PaneLevel = 2 Then
                ' On the last pane the same button finishes the wizard; bPrecedent puts the
                ' "Suivant" caption back.
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If
        Else
            ' Only pane 2 requires a card selection. When pane 2 was skipped, the contract path
            ' goes on with whatever gSelFe selection exists.
            If Grid_Fe.Rows.SelectedRows.Count = 0 And SBOforms.Item(pFormUID).PaneLevel = 2 Then
                SBOapp.MessageBox("Veuillez sélectionner au moins une fiche équipement à restituter", 1, "Ok", "", "")
                Exit Sub
            End If
            ' For cards, the message lists column 3 of each selected row. With rows whose values
            ' are A1 and B2, the text becomes "... série A1, B2, " and the Substring call below
            ' cuts the last ", " to give "... série A1, B2 ?".
            If CType(CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected, SAPbouiCOM.ValidValue).Value = "E" Then
                titre_msg = "Confirmez-vous la demande de restitution du numero de série "
                Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
                Rows = Grid.Rows.SelectedRows
                y = Rows.Count
                For x = 0 To y - 1
                    titre_msg = titre_msg & Grid.DataTable.GetValue(3, Rows.Item(x, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString & ", "
                Next
                ' Removes the trailing ", " added by the last loop pass before the question mark
                ' is appended.
                titre_msg = titre_msg.Substring(0, titre_msg.Length - 2) & " ?"
            Else
                titre_msg = "Confirmez-vous la demande restitution du contrat de service n° "
                Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
                Rows = Grid.Rows.SelectedRows
                Rows_Fe = Grid_Fe.Rows.SelectedRows
                y = Rows.Count
                For x = 0 To y - 1
                    titre_msg = titre_msg & Grid.DataTable.GetValue(0, Rows.Item(x, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString & ", "
                Next
                ' When only some cards of the contract are selected, the message names them after
                ' the contract numbers; when all are selected, it asks about the whole contract.
                If Rows_Fe.Count <> Grid_Fe.Rows.Count Then
                    titre_msg = titre_msg.Substring(0, titre_msg.Length - 2) & " (équipements "
                    y = Rows_Fe.Count
                    For x = 0 To y - 1
                        titre_msg = titre_msg & Grid_Fe.DataTable.GetValue("Numero de serie", Rows_Fe.Item(x, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString & ", "
                    Next
                    titre_msg = titre_msg.Substring(0, titre_msg.Length - 2) & " uniquement) ?"
                Else
                    titre_msg = titre_msg.Substring(0, titre_msg.Length - 2) & " ?"
                End If
            End If
            ' MessageBox returns the 1-based index of the button pressed, so 1 means "Oui"; any
            ' other answer leaves the form open with nothing written.
            x = SBOapp.MessageBox(titre_msg, 1, "Oui", "Non", "")
            If x = 1 Then
                frmAssistantDemandeRestitution_Validation(pFormUID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Steps back through the panes. If the card grid is empty or has one row, it goes back two
    ''' levels, the reverse of the skip in bSuivant; otherwise it goes back one. Précédent is
    ''' disabled once level 1 or lower is reached.
    ''' </summary>
    Public Sub frmAssistantDemandeRestitution_bPrecedent_Click(ByVal pFormUID As String)
        Dim Grid_Fe As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelFe").Specific
        If SBOforms.Item(pFormUID).PaneLevel > 1 Then
            If Grid_Fe.DataTable.GetValue(0, 0).ToString = "" OrElse Grid_Fe.DataTable.Rows.Count = 1 Then
                SBOforms.Item(pFormUID).PaneLevel = SBOforms.Item(pFormUID).PaneLevel - 2
            Else
                SBOforms.Item(pFormUID).PaneLevel = SBOforms.Item(pFormUID).PaneLevel - 1
            End If
            ' Any move back leaves the last pane, so the button caption returns from "Terminer" to
            ' "Suivant".
            CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Suivant"
            If SBOforms.Item(pFormUID).PaneLevel <= 1 Then SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        Else
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' The filter button calls this with no sort column, so the list is reloaded in its default
    ''' order.
    ''' </summary>
    Public Sub frmAssistantDemandeRestitution_bFiltre_Click(ByVal pFormUID As String, Optional ByVal pOrderBy As String = Nothing)
        frmAssistantDemandeRestitution_RefreshList(pFormUID, pOrderBy)
    End Sub

    ''' <summary>
    ''' Flags one equipment card for return. The card comes from the first selected row of
    ''' gSelection; other selected rows are not used here. The card update and the event rows commit
    ''' or roll back together. Errors are shown in the status bar and not rethrown, so Validation
    ''' still goes on after a failure.
    ''' </summary>
    Public Sub frmAssistantDemandeRestitution_DoValidationFE(ByVal pFormUID As String)
        Dim oAnnul As New clsAnnulDemandeRestitution
        Try
            SBOTools.AddLog("frmAssistantDemandeRestitution_DoValidationFE", SBOTools.enuLogLevel.DEBUG)

            Dim oRecordMul As SAPbobsCOM.Recordset
            Dim oRecordMul3 As SAPbobsCOM.Recordset

            oRecordMul = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oRecordMul3 = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)

            Dim insID As Integer
            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
            Dim oItems As SAPbouiCOM.Items = oForm.Items
            Dim Grid As SAPbouiCOM.Grid = oItems.Item("gSelection").Specific

            ' GetDataTableRowIndex turns the visible grid row into its data-table row, so the
            ' right card ID is read even after the grid was sorted. Column 0 holds the card ID.
            insID = CType(Grid.DataTable.GetValue(0, Grid.GetDataTableRowIndex(Grid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))), Integer)

            SBOTools.AddLog("frmAssistantDemandeRestitution_DoValidationFE : Début : InsID=" & insID.ToString, SBOTools.enuLogLevel.DEBUG)

            Dim oCustomerEquipmentCard As SAPbobsCOM.CustomerEquipmentCards
            oCustomerEquipmentCard = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            ' The card is loaded and registered in oAnnul before the transaction starts, so a
            ' missing card aborts the run with nothing written.
            If Not oCustomerEquipmentCard.GetByKey(insID) Then Throw New Exception("Impossible d'accéder à la FE " & insID.ToString)
            oAnnul.AddElements(CStr(insID), clsAnnulation.enTypeElement.FicheEquipement)

            ' One transaction wraps the card update, both events and the cancellation record, as
            ' in DoValidationCS.
            If Not SBOTools.InTransaction Then SBOTools.StartTransaction()

            Dim strSql As String
            Dim insIDClient As String = oCustomerEquipmentCard.CustomerCode

            ' Setting U_IXVINOR_DmdRestitu to "Y" removes the card from both list queries, which
            ' exclude cards already flagged.
            oCustomerEquipmentCard.UserFields.Fields.Item("U_IXVINOR_DmdRestitu").Value = "Y"
            oCustomerEquipmentCard.UserFields.Fields.Item("U_IXVINOR_RestDate").Value = SBOTools.GetValDataSource(pFormUID, "RestDate", True)
            oCustomerEquipmentCard.UserFields.Fields.Item("U_IXVINOR_RestInfos").Value = SBOTools.GetValDataSource(pFormUID, "RestInfos", True)
            ' Update returns 0 on success; any other value raises an exception, which ends in the
            ' rollback in the Catch block.
            If oCustomerEquipmentCard.Update() <> 0 Then Throw New Exception("Echec à la modification de la FE " & insID.ToString & " : " & SBOcomp.GetLastErrorDescription)
            SBOTools.AddLog("frmAssistantDemandeRestitution_DoValidationFE : FE mise à jour (Demande de restitution=Oui) ", SBOTools.enuLogLevel.INFO)


            ' Finds an active 'R' contract holding this card. When there is none, "-1" is stored,
            ' which is written into U_ContractID and also stops the contract event below.
            oRecordMul3.DoQuery("Select OCTR.ContractID from CTR1 inner join OCTR on ctr1.contractID =OCTR.ContractID where srvcType='R' and Status='A' AND InsID=" & insID.ToString)
            If oRecordMul3.EoF Then
                ContractID_AssRest = CStr(-1)
            Else
                ContractID_AssRest = CStr(oRecordMul3.Fields.Item(0).Value)
            End If
            '''''''''''''''''''''''''''''''''''''''''' Evènement FE ''''''''''''''''''''''''''''''''''''''''''
            strSql = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) "
            ' The new code is the highest existing code read as an integer plus one, or '0' when
            ' the table is empty. For example, with codes "7" and "12" present, the next row gets
            ' "13" and not "8", because the maximum is taken on integers. The same value fills
            ' name.
            strSql += "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & insID.ToString & ", "
            strSql += "'" & StrClean(insIDClient) & "', "
            strSql += "'" & Format(Now, "yyyyMMdd") & "',"
            strSql += "'" & Format(Date.Now, "HHmm") & "',"
            strSql += "12,"
            strSql += "'" & Format(Now, "yyyyMMdd") & "',"
            strSql += "'',"
            strSql += "'',"
            strSql += "'',"
            strSql += "'',"
            strSql += "'" & StrClean(SBOcomp.UserName) & "',"
            strSql += "'" & StrClean(My.Computer.Name) & "',"
            ' The contract ID is appended without quotes, so "-1" is stored as the number -1 when
            ' no contract was found.
            strSql += ContractID_AssRest.ToString
            strSql += " FROM [@IXVINOR_LOCAONE_EVTFE]"

            SBOTools.AddLog(strSql, SBOTools.enuLogLevel.TRACE)
            oRecordMul.DoQuery(strSql)

            ' Records the event just inserted in the cancellation record, so that the operation
            ' saved below can undo it.
            oAnnul.AddLastEvtFE()

            'Ajout du lien entre "Contrat de prestation de service Standard" et "Equipement" :
            '''''''''''''''''''''''''''''''''''''''''' Evènement sur l'avenant de CS ''''''''''''''''''''''''''''''''''''''''''
            If CDbl(ContractID_AssRest) <> -1 Then
                ' Reached only when a contract was found. It writes the same kind of event for the
                ' contract, using the card's customer code.
                strSql = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) "
                strSql += "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & ContractID_AssRest.ToString & ", "
                strSql += "'" & StrClean(insIDClient) & "', "
                strSql += "'" & Format(Date.Now, "yyyyMMdd") & "',"
                strSql += "'" & Format(Date.Now, "HHmm") & "',"
                strSql += "12,"
                strSql += "'" & Format(Date.Now, "yyyyMMdd") & "',"
                oRecordMul.DoQuery("select count(*) from CTR1 where contractID='" & ContractID_AssRest.ToString & "'")
                ' A contract with exactly one card line (or a count query that returned no row)
                ' gives a total return; for example, a contract with 3 CTR1 lines gives a partial
                ' return.
                If oRecordMul.EoF OrElse oRecordMul.Fields.Item(0).Value = 1 Then
                    strSql += "'Demande de restitution totale',"
                Else
                    strSql += "'Demande de restitution partielle',"
                End If
                strSql += "'',"
                strSql += "'',"
                strSql += "'',"
                strSql += "'" & StrClean(SBOcomp.UserName) & "',"
                strSql += "'" & StrClean(My.Computer.Name) & "'"
                strSql += " FROM [@IXVINOR_LOCAONE_EVTCS]"
                SBOTools.AddLog(strSql, SBOTools.enuLogLevel.TRACE)
                oRecordMul.DoQuery(strSql)
                oAnnul.AddLastEvtCS()
            End If



            'Objet de l'opération, sauvegarde de la dernière opération pour rappel :
            frmAssistantDemandeRestitution_NumOp = oAnnul.Save()
            ' The operation number from Save is linked to the form's activity before the commit,
            ' so it is part of the same transaction.
            UpdateActivity(pFormUID, frmAssistantDemandeRestitution_NumOp)
            ' The commit comes before the template selection opens, so the return stays saved
            ' whatever happens in that next form.
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
            ' Shared parameters of frmSelectionModeleContrat are reset, then filled one by one,
            ' and must all be set before frmSelectionModeleContrat_Load is called.
            frmSelectionModeleContrat.ResetParam()

            SBOTools.AddLog("frmAssistantDemandeRestitution_DoValidationFE : Edition de l'avenant", SBOTools.enuLogLevel.DEBUG)
            frmSelectionModeleContrat.Operation = oAnnul.NumOperation
            frmSelectionModeleContrat.CardCode = insIDClient
            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
            frmSelectionModeleContrat.PrefixDoc = "Av_restitutionFE"
            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
            frmSelectionModeleContrat.insID = Nothing
            frmSelectionModeleContrat.ContractID = 0
            ReDim frmSelectionModeleContrat.insID(1)
            ' Slot 0 gets the same card ID as above, read again from the first selected row of
            ' gSelection.
            frmSelectionModeleContrat.insID(0) = CType(Grid.DataTable.GetValue(0, Grid.GetDataTableRowIndex(Grid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))), Integer)

            frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)

            SBOTools.AddLog("frmAssistantDemandeRestitution_DoValidationFE : Fermeture de la fenêtre", SBOTools.enuLogLevel.INFO)
            ' The wizard closes only after the template selection has been opened.
            oForm.Close()

            SBOTools.SetStatusBarMessage("LocaOne : Demande de restitution terminé.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            SBOapp.MessageBox("Demande de restitution terminé.", 1, "Ok", "", "")
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDemandeRestitution_ValidationFE : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            If SBOTools.InTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
        End Try
    End Sub

    ''' <summary>
    ''' Flags every card selected in gSelFe for the contract selected in gSelection. Each card gets
    ''' its own event row. The contract gets one event labelled total or partial. Everything runs in
    ''' one transaction, with all selected card IDs handed to the amendment template selection.
    ''' </summary>
    Public Sub frmAssistantDemandeRestitution_DoValidationCS(ByVal pFormUID As String)
        Dim contrat_Display As String
        Dim InCollection As New Collection
        contrat_Display = ""

        Dim contrat As Integer
        Dim contratLigne As String
        Dim insID As String
        Dim LG_FE As String = ""

        Dim oCS As SAPbobsCOM.ServiceContracts
        Dim oCustomerEquipmentCard As SAPbobsCOM.CustomerEquipmentCards = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
        contrat = 0
        Dim strSql As String

        Dim oAnnul As New clsAnnulDemandeRestitution

        Try
            SBOTools.AddLog("frmAssistantDemandeRestitution_DoValidationCS", SBOTools.enuLogLevel.DEBUG)

            Dim oRecordMul, oRecordMul2 As SAPbobsCOM.Recordset
            oRecordMul = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            oRecordMul2 = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            oCS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
            Dim oItems As SAPbouiCOM.Items = oForm.Items
            Dim GridContrat As SAPbouiCOM.Grid = oItems.Item("gSelection").Specific
            Dim Grid As SAPbouiCOM.Grid = oItems.Item("gSelFe").Specific

            ' Only the first selected contract is used. Its ID is kept as text and placed unquoted
            ' in the SQL below.
            contratLigne = CType(GridContrat.DataTable.GetValue(0, GridContrat.GetDataTableRowIndex(GridContrat.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))), String)
            oRecordMul.DoQuery("Select CstMrCode from OCTR where contractID=" & contratLigne.ToString)
            If Not oRecordMul.EoF Then
                ' The contract's customer code is stored directly in
                ' frmSelectionModeleContrat.CardCode and reused for every event row. When the
                ' contract is not found, that property keeps its previous value.
                frmSelectionModeleContrat.CardCode = oRecordMul.Fields.Item(0).Value.ToString
            End If

            If Not SBOTools.InTransaction Then SBOTools.StartTransaction()

            ' Goes through the selected card rows in selection order. Each card is added to
            ' InCollection for the template selection and to oAnnul for cancellation before it is
            ' updated.
            For contrat = 0 To Grid.Rows.SelectedRows.Count - 1
                insID = CType(Grid.DataTable.GetValue(0, Grid.GetDataTableRowIndex(Grid.Rows.SelectedRows.Item(contrat, SAPbouiCOM.BoOrderType.ot_RowOrder))), String)
                InCollection.Add(insID)

                oAnnul.AddElements(insID, clsAnnulation.enTypeElement.FicheEquipement)

                'Modification de la Fiche équipement (Instantiation of an existing object)
                SBOTools.AddLog("frmAssistantDemandeRestitution_DoValidationCS : Mise à jour de la FE " & insID, SBOTools.enuLogLevel.DEBUG)
                If Not oCustomerEquipmentCard.GetByKey(CInt(insID)) Then Throw New Exception("Impossible d'accéder à la FE " & insID)
                oCustomerEquipmentCard.UserFields.Fields.Item("U_IXVINOR_DmdRestitu").Value = "Y"
                oCustomerEquipmentCard.UserFields.Fields.Item("U_IXVINOR_RestDate").Value = SBOTools.GetValDataSource(pFormUID, "RestDate", True)
                oCustomerEquipmentCard.UserFields.Fields.Item("U_IXVINOR_RestInfos").Value = SBOTools.GetValDataSource(pFormUID, "RestInfos", True)
                ' A failed update on any card throws an exception. The Catch rolls back every card
                ' and event already written in this loop.
                If oCustomerEquipmentCard.Update() <> 0 Then Throw New Exception("Echec lors de la modification de la FE " & insID & " : " & SBOcomp.GetLastErrorDescription)
                SBOTools.AddLog("frmAssistantDemandeRestitution_DoValidationCS : FE mise à jour (Demande de restitution=Oui) ", SBOTools.enuLogLevel.INFO)

                'Ajout de la ligne sur l'evenement Intervention :
                '''''''''''''''''''''''''''''''''''''''''' Evènement FE ''''''''''''''''''''''''''''''''''''''''''
                strSql = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) "
                ' Same code generation as in DoValidationFE: the highest integer code plus one, or
                ' '0' on an empty table. Because the rows are inserted one after another, each
                ' card row gets the next number.
                strSql += "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & insID.ToString & ", "
                strSql += "'" & StrClean(frmSelectionModeleContrat.CardCode) & "', "
                strSql += "'" & Format(Now, "yyyyMMdd") & "',"
                strSql += "'" & Format(Date.Now, "HHmm") & "',"
                strSql += "12,"
                strSql += "'" & Format(Now, "yyyyMMdd") & "',"
                strSql += "'',"
                strSql += "'',"
                strSql += "'',"
                strSql += "'',"
                strSql += "'" & StrClean(SBOcomp.UserName) & "',"
                strSql += "'" & StrClean(My.Computer.Name) & "',"
                strSql += contratLigne.ToString
                strSql += " FROM [@IXVINOR_LOCAONE_EVTFE]"
                SBOTools.AddLog(strSql, SBOTools.enuLogLevel.TRACE)
                oRecordMul.DoQuery(strSql)

                oAnnul.AddLastEvtFE()
            Next

            'Ajout du lien entre "Contrat de prestation de service Standard" et "Equipement" :
            '''''''''''''''''''''''''''''''''''''''''' Evènement sur l'avenant de CS ''''''''''''''''''''''''''''''''''''''''''
            strSql = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) "
            strSql += "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & contratLigne.ToString & ", "
            strSql += "'" & StrClean(frmSelectionModeleContrat.CardCode) & "', "
            strSql += "'" & Format(Date.Now, "yyyyMMdd") & "',"
            strSql += "'" & Format(Date.Now, "HHmm") & "',"
            strSql += "12,"
            strSql += "'" & Format(Date.Now, "yyyyMMdd") & "',"
            ' With 4 cards listed and 3 selected, the counts differ and the label is 'Restitution
            ' partielle'; with all 4 selected it is 'Restitution totale'.
            If Grid.Rows.SelectedRows.Count <> Grid.Rows.Count Then
                strSql += "'Restitution partielle',"
            Else
                strSql += "'Restitution totale',"
            End If
            strSql += "'',"
            strSql += "'',"
            strSql += "'',"

            strSql += "'" & StrClean(SBOcomp.UserName) & "',"
            strSql += "'" & StrClean(My.Computer.Name) & "'"
            strSql += " FROM [@IXVINOR_LOCAONE_EVTCS]"
            SBOTools.AddLog(strSql, SBOTools.enuLogLevel.TRACE)
            oRecordMul.DoQuery(strSql)
            oAnnul.AddLastEvtCS()

            'Objet de l'opération, sauvegarde de la dernière opération pour rappel :
            frmAssistantDemandeRestitution_NumOp = oAnnul.Save()
            ' Links the saved operation to the activity inside the transaction, just before the
            ' commit.
            UpdateActivity(pFormUID, frmAssistantDemandeRestitution_NumOp)

            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

            SBOTools.AddLog("frmAssistantDemandeRestitution_DoValidationCS : Edition de l'avenant", SBOTools.enuLogLevel.DEBUG)

            frmSelectionModeleContrat.Operation = oAnnul.NumOperation
            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
            frmSelectionModeleContrat.PrefixDoc = "Av_restitutionContrat"
            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
            frmSelectionModeleContrat.insID = Nothing
            frmSelectionModeleContrat.ContractID = 0
            ' The card IDs collected during the loop are copied into
            ' frmSelectionModeleContrat.insID from index 0, in selection order.
            ReDim frmSelectionModeleContrat.insID(InCollection.Count)
            contrat = 0
            For Each insID In InCollection
                frmSelectionModeleContrat.insID(contrat) = CType(insID, Integer)
                contrat += 1
            Next
            ' Opens the amendment template selection after the commit, with the customer code set
            ' earlier from the contract.
            frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)

            SBOTools.AddLog("frmAssistantDemandeRestitution_DoValidationCS : Fermeture de la fenêtre", SBOTools.enuLogLevel.INFO)
            oForm.Close()

            SBOTools.SetStatusBarMessage("LocaOne : Demande de restitution terminée.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            SBOapp.MessageBox("Demande de restitution terminée.", 1, "Ok", "", "")
        Catch ex As Exception
            ' Rolls back every card update and event insert of this run, since they all share the
            ' transaction opened above.
            If SBOTools.InTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantDemandeRestitution_ValidationCS : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            If SBOTools.InTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
        End Try
    End Sub

    ''' <summary>
    ''' Runs the card path when the combo value is "E" and the contract path for any other value.
    ''' Both paths catch their own errors, so CorrectServiceContractNextKey runs after every
    ''' validation, failed or not.
    ''' </summary>
    Public Sub frmAssistantDemandeRestitution_Validation(ByVal pFormUID As String)
        'Ajout des entetes UDT
        SBOTools.AddLog("frmAssistantDemandeRestitution_Validation", SBOTools.enuLogLevel.FORM_EVENT)

        If CType(CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected, SAPbouiCOM.ValidValue).Value = "E" Then
            'UDT Fiche Equipement
            frmAssistantDemandeRestitution_DoValidationFE(pFormUID)
        Else
            'UDT Avenant de Contrat de service standard
            frmAssistantDemandeRestitution_DoValidationCS(pFormUID)
        End If

        If Not SBOTools.CorrectServiceContractNextKey() Then
            ' A failure is only reported in the status bar; the return already saved is not
            ' touched.
            SBOTools.SetStatusBarMessage("LocaOne : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End If
    End Sub

#Region "Code renseigement tInfos"
    ''' <summary>
    ''' Builds the tInfos text by joining, one per line, the info of each selected row in
    ''' gSelection. Column 0 is read as an integer ID and passed to GetInfosFE in card mode ("E") or
    ''' to GetInfosContrat otherwise. For two selected rows with infos "A" and "B", the result is
    ''' "A" &amp; vbNewLine &amp; "B".
    ''' </summary>
    Public Function Renseigne_tInfos(ByVal pFormUID As String) As String
        Dim x As Integer
        Dim comboType As SAPbouiCOM.ComboBox
        Dim infos As String

        Dim Grid As SAPbouiCOM.Grid = CType(SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)
        Dim Rows As SAPbouiCOM.SelectedRows = Grid.Rows.SelectedRows
        Dim y As Integer = Rows.Count 'nombre de ligne sélectionner
        x = 0
        infos = ""
        Try
            comboType = CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox)

            ' The separator is added only before the second and later entries, so the text never
            ' starts or ends with a blank line.
            While x < y
                If infos <> String.Empty Then infos = infos & vbNewLine
                If CType(comboType.Selected, SAPbouiCOM.ValidValue).Value = "E" Then
                    infos = infos & GetInfosFE(CType(Grid.DataTable.GetValue(0, Rows.Item(x, SAPbouiCOM.BoOrderType.ot_RowOrder)), Integer))
                Else
                    infos = infos & GetInfosContrat(CType(Grid.DataTable.GetValue(0, Rows.Item(x, SAPbouiCOM.BoOrderType.ot_RowOrder)), Integer))
                End If
                x = x + 1
            End While

            Return infos
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : Renseigne_tInfos : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            ' On error, returns the text built up to the failing row, so rows read before the
            ' error are still shown.
            Return infos
        End Try
    End Function
#End Region


End Module
