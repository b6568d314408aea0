' Supports the renewal assistant form: it fills the contract-template and owner combo boxes from
' company tables, and opens a document-generation form preloaded with the assistant's dates and
' settings as a preview. It also collects the equipment cards behind the rows selected in the
' grid, and rewrites an equipment card with the assistant's site data. Module-level state set
' elsewhere links these steps: the customer code, the template document number and the source
' document type drive both the preview and the equipment search. FindFE refills the shared list of
' equipment IDs on each call. Maj_FE records each card's prior state in the cancellation object
' before changing it, and only changes the card it is given in memory.
Option Explicit On

Imports System.Windows.Forms
Imports LorriNo.SBOTools
Imports ObsaTix.Objets
Imports Microsoft.Office.Interop.Word

Partial Module frmAssistantRenouvellement

#Region "GestionClick"
    ''' <summary>
    ''' The preview goes ahead only when the input check returns an empty string or "Gestionnaire",
    ''' so a missing manager alone does not block it. Any other label it returns is inserted into
    ''' the message shown to the user.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_bPrevisu_Click(ByVal pFormUID As String)
        If Not (frmAssistantRenouvellement_CheckSaisie(pFormUID) = "" Or frmAssistantRenouvellement_CheckSaisie(pFormUID).Equals("Gestionnaire")) Then
            SBOapp.MessageBox("La prévisualisation est impossible car celle-ci manque d'information (" & frmAssistantRenouvellement_CheckSaisie(pFormUID) & ")", 1, "Ok", "", "")
            Exit Sub
        End If
        Dim oForm As SAPbouiCOM.Form = Nothing
        Try
            Dim oFormSrc As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
            Dim oItemsSrc As SAPbouiCOM.Items = oFormSrc.Items


            ' GenereDocs_Load(True) returns the UID of the generation form. That form stays frozen
            ' while its filters are set, so it redraws once. The document-date filters are
            ' cleared, all three document kinds are ticked and every template is allowed.
            oForm = SBOforms.Item(frmGenereDocs.GenereDocs_Load(True))
            Dim oItems As SAPbouiCOM.Items = oForm.Items
            oForm.Freeze(True)


            oItems.Item("DateDu").Specific.value = oItemsSrc.Item("tDateDeb").Specific.value
            oItems.Item("DateAu").Specific.value = oItemsSrc.Item("tDateFIN").Specific.value
            oItems.Item("DateDocDu").Specific.value = ""
            oItems.Item("DateDocAu").Specific.value = ""
            CType(oItems.Item("cCdes").Specific, SAPbouiCOM.CheckBox).Checked = True
            CType(oItems.Item("cLivr").Specific, SAPbouiCOM.CheckBox).Checked = True
            CType(oItems.Item("cFact").Specific, SAPbouiCOM.CheckBox).Checked = True
            CType(oItems.Item("cModeleCon").Specific, SAPbouiCOM.ComboBox).Select("(tous)", SAPbouiCOM.BoSearchKey.psk_ByValue)
            oForm.Freeze(False)
            ' Both generate buttons are disabled, so the opened form serves only to display the
            ' preview.
            oItems.Item("bGenererS").Enabled = False
            oItems.Item("bGenerer").Enabled = False

            Dim strTypeDoc As String
            ' A combo with nothing chosen has Selected = Nothing, and reading Value would throw,
            ' so the document type falls back to an empty string.
            If Not CType(oItemsSrc.Item("cTypeDoc").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then
                strTypeDoc = CType(oItemsSrc.Item("cTypeDoc").Specific, SAPbouiCOM.ComboBox).Selected.Value
            Else
                strTypeDoc = ""
            End If

            ' The same fixed date is always passed as the end-of-all-ongoing date, whatever the
            ' user entered.
            Dim dtDateFinToutEnCours As Date = CDate("01/01/1900")
            Dim strFrequUnit As String
            If Not CType(oItemsSrc.Item("cFrequUnit").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then
                strFrequUnit = CType(oItemsSrc.Item("cFrequUnit").Specific, SAPbouiCOM.ComboBox).Selected.Value
            Else
                ' When no frequency unit is chosen, "M" is used by default.
                strFrequUnit = "M"
            End If

            ' The template description is looked up in OCTT by the selected template name, cleaned
            ' and quoted. Unlike the type and frequency combos, the template and cTermEchu combos
            ' are read without a Nothing check, so an empty selection there throws and is reported
            ' through the Catch.
            frmGenereDocs.TraiteContrat(oForm.UniqueID, _
                                                         "-1", _
                                                         frmAssistantRenouvellement_CardCode, _
                                                         SBOTools.GetCardName(frmAssistantRenouvellement_CardCode), _
                                                         oItemsSrc.Item("tNom").Specific.Value, _
                                                         SBOTools.GetSelectFromWhere("Descriptio", "OCTT", "TmpltName", "'" & (StrClean(CType(oItemsSrc.Item("cModeleCon").Specific, SAPbouiCOM.ComboBox).Selected.Value)) & "'"), _
                                                         strTypeDoc, _
                                                         SBOTools.DStr2Date(oItemsSrc.Item("tDateDeb").Specific.value), _
                                                         SBOTools.DStr2Date(oItemsSrc.Item("tDateFIN").Specific.value), _
                                                         dtDateFinToutEnCours, _
                                                         oItemsSrc.Item("tFrequQte").Specific.value, _
                                                         strFrequUnit, _
                                                         oItemsSrc.Item("tJourGen").Specific.value, _
                                                         frmAssistantRenouvellement_DevisModele_DocNum.ToString, _
                                                         (CType(oItemsSrc.Item("cTermEchu").Specific, SAPbouiCOM.ComboBox).Selected.Value = "Y"), _
                                                         True, _
                                                          Nothing, _
                                                         #1/1/1899#, _
                                                         "", _
                                                         Nothing)
        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : frmAssistantRenouvellement_bPrevisu_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            If oForm IsNot Nothing Then oForm.Freeze(False)
        End Try
    End Sub
#End Region

#Region "Initialisation"
    ''' <summary>
    ''' The template query depends on the form type. Two types list templates with U_TypeLoc 'L',
    ''' one lists 'C' or 'P', and the E variant lists templates with no type or any other type. An
    ''' unknown form type runs a query that returns a message text instead of templates.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_LoadModeles(ByVal pFormUID As String)
        Try
            Dim strUserReq As String
            Select Case SBOforms.Item(pFormUID).TypeEx

                Case "IXVINOR_FAssREN", "IXVINOR_FAssREND"
                    strUserReq = "SELECT TmpltName FROM OCTT WHERE Deleted='N' and U_TypeLoc='L'"

                Case "IXVINOR_FAssRENP"
                    strUserReq = "SELECT TmpltName FROM OCTT WHERE Deleted='N' and (U_TypeLoc='C' or U_TypeLoc='P')"

                Case "IXVINOR_FAssRENE"
                    strUserReq = "SELECT TmpltName FROM OCTT WHERE Deleted='N' and (U_TypeLoc IS NULL OR (U_TypeLoc<>'C' and U_TypeLoc<>'L' and U_TypeLoc<>'P'))"

                Case Else
                    strUserReq = "SELECT 'Type de form invalide'"
            End Select

            Dim rsRecord As SAPbobsCOM.Recordset
            rsRecord = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rsRecord.DoQuery(strUserReq)

            Dim cbox As SAPbouiCOM.ComboBox
            cbox = CType(SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific, SAPbouiCOM.ComboBox)
            ' Removing index 0 repeatedly empties the list, because the remaining entries shift
            ' down. Repeated loads therefore start from an empty combo and do not duplicate
            ' entries.
            Do While cbox.ValidValues.Count > 0
                cbox.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
            Loop

            Do While (Not rsRecord.EoF)
                ' The template name is used both as value and as description, and the preview
                ' later reads Selected.Value as that name for its OCTT lookup.
                cbox.ValidValues.Add(rsRecord.Fields.Item("TmpltName").Value.ToString, rsRecord.Fields.Item("TmpltName").Value.ToString)
                rsRecord.MoveNext()
            Loop
            Runtime.InteropServices.Marshal.ReleaseComObject(rsRecord)

        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    Public Sub frmAssistantRenouvellement_LoadUsers(ByVal pFormUID As String)
        Try
            Dim strUserReq As String = "SELECT INTERNAL_K, U_NAME FROM OUSR"

            Dim cbox As SAPbouiCOM.ComboBox
            Dim rsRecord As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rsRecord.DoQuery(strUserReq)

            cbox = CType(SBOforms.Item(pFormUID).Items.Item("cOwner").Specific, SAPbouiCOM.ComboBox)
            Do While cbox.ValidValues.Count > 0
                cbox.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
            Loop
            ' The entry with value 0 stands for the logged-in user and comes before the real
            ' users, who are keyed by their INTERNAL_K.
            cbox.ValidValues.Add(0, "(utilisateur connecté)") ' Utilisateur en cours

            Do While (Not rsRecord.EoF)
                cbox.ValidValues.Add(rsRecord.Fields.Item("INTERNAL_K").Value.ToString, rsRecord.Fields.Item("U_NAME").Value.ToString)
                rsRecord.MoveNext()
            Loop
            Runtime.InteropServices.Marshal.ReleaseComObject(rsRecord)

        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : frmAssistantRenouvellement_LoadUsers : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub
#End Region

#Region "Matériel à renouveler"
    ''' <summary>
    ''' Turns the selected grid rows into equipment card IDs, adds them to the shared list and shows
    ''' one info line per card in tInfos. Column 0 of the grid holds something different for each
    ''' source document type: the card ID itself for "E", a delivery entry for "L" and a contract ID
    ''' for "C". Returns True on success and False when nothing is found or an error occurs.
    ''' </summary>
    Public Function frmAssistantRenouvellement_FindFE(ByVal pFormUID As String)
        Dim retour As String = ""
        Dim strSLsLivr As String = ""
        Dim strInsId As String
        Dim rsRecord As SAPbobsCOM.Recordset = Nothing
        Try
            rsRecord = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim oGrid As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific

            ' The list is cleared on every call, so it reflects only the current selection. A
            ' False result can still leave it partly filled.
            frmAssistantRenouvellement_colListeFE.Clear()

            Select Case frmAssistantRenouvellement_TypeDocSource
                Case "E"
                    For i As Integer = 0 To oGrid.Rows.SelectedRows.Count - 1
                        strInsId = oGrid.DataTable.GetValue(0, oGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))
                        retour = retour & modLocaOne.GetInfosFE(strInsId) & vbCrLf
                        frmAssistantRenouvellement_colListeFE.Add(strInsId)
                    Next

                Case "L"
                    ' Equipment cards are matched to delivered serial numbers (SRI1 rows with
                    ' BaseType 15 and BaseEntry among the selected deliveries) through a composite
                    ' key of item code, '@*@' and serial. For example, item A1 with serial S9
                    ' gives 'A1@*@S9' on both sides.
                    strSLsLivr = "SELECT insID, internalSN FROM OINS WHERE (ItemCode+'@*@'+internalSN) IN (SELECT SRI1.ItemCode+'@*@'+OSRI.IntrSerial FROM SRI1 INNER JOIN OSRI ON OSRI.ItemCode=SRI1.ItemCode AND OSRI.SysSerial=SRI1.SysSerial WHERE (SRI1.BaseType = 15) AND SRI1.BaseEntry in ( "
                    For i As Integer = 0 To oGrid.Rows.SelectedRows.Count - 1
                        strSLsLivr &= oGrid.DataTable.GetValue(0, oGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString & ","
                    Next
                    ' Substring drops the trailing comma, then "))" closes the IN list and the
                    ' subquery. With no selected row, the cut removes the space after the opening
                    ' parenthesis instead, the query fails and the Catch returns False.
                    rsRecord.DoQuery(strSLsLivr.Substring(0, strSLsLivr.Length - 1) & "))")
                    If rsRecord.EoF Then
                        SBOTools.SetStatusBarMessage("LocaOne : Impossible de trouver une fiche équipement associée au BL selectionné.", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        ' When no card is found, the function returns False before tInfos is
                        ' touched, so the previous info text stays visible.
                        Return False
                    Else
                        Do While (Not rsRecord.EoF)
                            strInsId = rsRecord.Fields.Item("insId").Value.ToString
                            retour = retour & modLocaOne.GetInfosFE(strInsId) & vbCrLf
                            frmAssistantRenouvellement_colListeFE.Add(strInsId)
                            rsRecord.MoveNext()
                        Loop
                    End If


                Case "C"
                    ' For contracts, the cards come from the contract lines (CTR1) joined to OINS
                    ' on InsID.
                    strSLsLivr = "SELECT OINS.insID, OINS.internalSN FROM OCTR INNER JOIN CTR1 ON CTR1.ContractID=OCTR.ContractID INNER JOIN OINS ON OINS.InsID=CTR1.InsID WHERE OCTR.ContractID IN ( "
                    For i As Integer = 0 To oGrid.Rows.SelectedRows.Count - 1
                        strSLsLivr &= oGrid.DataTable.GetValue(0, oGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString & ","
                    Next
                    strSLsLivr = strSLsLivr.Substring(0, strSLsLivr.Length - 1) & ")"
                    rsRecord.DoQuery(strSLsLivr)
                    If rsRecord.EoF Then
                        SBOTools.SetStatusBarMessage("LocaOne : Impossible de trouver une fiche équipement associée au contrat selectionné.", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        Return False
                    Else
                        Do While (Not rsRecord.EoF)
                            strInsId = rsRecord.Fields.Item("insId").Value
                            retour = retour & modLocaOne.GetInfosFE(strInsId) & vbCrLf
                            frmAssistantRenouvellement_colListeFE.Add(strInsId)
                            rsRecord.MoveNext()
                        Loop
                    End If

            End Select

            ' Each card contributes one GetInfosFE line followed by a CRLF; the panel is shown
            ' only on success.
            tInfos.Value = retour
            tInfosItem.Visible = True
            Return True

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_FindFE : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
            Return False
        Finally
            ' The Finally block releases the recordset on every path, including the early Return
            ' False exits.
            If rsRecord IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(rsRecord)
        End Try
    End Function
#End Region

#Region "Mise à jour fiche matériel"
    ''' <summary>
    ''' Applies the assistant's customer, site and address to pFE in memory; saving pFE itself is
    ''' left to the caller. Returns 0 on success and -1 when the replaced card cannot be loaded or
    ''' updated. The card's state is recorded in the cancellation object before any field is
    ''' changed, so that the change can be undone.
    ''' </summary>
    Public Function frmAssistantRenouvellement_Maj_FE(ByVal pFormUID As String, ByRef pFE As SAPbobsCOM.CustomerEquipmentCards, ByVal strAgence As String, pSvg As Object, ByVal pInsID As Integer, ByVal pOldInsId As Integer) As Integer
        Dim SvgDoc As clsAnnulMiseEnService_generic = CType(pSvg, clsAnnulMiseEnService_generic)
        SvgDoc.AddElements(CStr(pInsID), clsAnnulation.enTypeElement.FicheEquipement)
        SvgDoc.SaveInfoFE(pInsID, pFE)

        If Not frmAssistantRenouvellement_CardCode.Trim = "" Then
            pFE.CustomerCode = frmAssistantRenouvellement_CardCode
        End If

        ' Prepends the current site name to the history unless the history already starts with it,
        ' so a rerun on the same site adds no duplicate. For example, history "Site B" with site
        ' "Site A" becomes "Site A", a CR, then "Site B".
        If Not pFE.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value.ToString.StartsWith(pFE.InstallLocation) Then
            pFE.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value = pFE.InstallLocation + vbCr + pFE.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value
        End If

        ' The site fields are overwritten only after the old location has gone into the history;
        ' reversing these steps would lose the old site name.
        pFE.InstallLocation = SBOTools.GetValEditText(pFormUID, "tNom")
        pFE.Street = SBOTools.GetValEditText(pFormUID, "tAdr1")
        pFE.Block = SBOTools.GetValEditText(pFormUID, "tAdr2")
        pFE.County = SBOTools.GetValEditText(pFormUID, "tAdr3")
        pFE.City = SBOTools.GetValEditText(pFormUID, "tVille")
        pFE.ZipCode = SBOTools.GetValEditText(pFormUID, "tCP")

        ' A value of -1 means no card is being replaced. Otherwise the two cards are linked both
        ' ways (ReplaceSN on the new card, ReplacedBySN on the old one). The old card is saved at
        ' once, after its prior state has been recorded.
        If Not pOldInsId = -1 Then
            Dim OldFE As SAPbobsCOM.CustomerEquipmentCards = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards), SAPbobsCOM.CustomerEquipmentCards)
            If OldFE.GetByKey(pOldInsId) Then
                SvgDoc.AddElements(CStr(pOldInsId), clsAnnulation.enTypeElement.FicheEquipement)
                SvgDoc.SaveInfoFE(pOldInsId, OldFE)
                pFE.ReplaceSN = pOldInsId
                ' The deal type comes from the form's TypeEng user data source and is set only on
                ' the replacing card.
                pFE.UserFields.Fields.Item("U_IXVINOR_DEAL").Value = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeEng").ValueEx
                OldFE.ReplacedBySN = pInsID
                If OldFE.Update <> 0 Then
                    Return -1
                End If
            Else
                Return -1
            End If
        End If

        ' A differing market value is copied, even when it is empty. When the value is unchanged
        ' and empty, the field is set to null instead.
        pFE.UserFields.Fields.Item("U_IXVINOR_AgenceInt").Value = ""
        If pFE.UserFields.Fields.Item("U_Marche").Value.ToString <> SBOTools.GetValComboBox(pFormUID, "cMarche") Then
            pFE.UserFields.Fields.Item("U_Marche").Value = SBOTools.GetValComboBox(pFormUID, "cMarche")
        ElseIf SBOTools.GetValComboBox(pFormUID, "cMarche") = "" Then
            pFE.UserFields.Fields.Item("U_Marche").SetNullValue()
        End If

        ' The agency is overwritten only when strAgence is not Nothing; an empty string still
        ' overwrites it.
        If Not strAgence Is Nothing Then
            pFE.UserFields.Fields.Item("U_IXVINOR_AGENCE").Value = strAgence
        End If

        Return 0
    End Function
#End Region

End Module
