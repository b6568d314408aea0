' Drives the commissioning assistant form: it fills its template and owner combo boxes from the
' company database, gathers equipment cards from the rows selected in its grid, and previews
' contract documents. The preview opens the document generation form, copies the assistant's dates
' and choices into it, then hands the contract parameters to frmGenereDocs.TraiteContrat.
' Equipment lookup depends on frmAssistantMiseEnService_TypeDocSource and fills both the shared
' collection frmAssistantMiseEnService_colListeFE and the tInfos text. Each database query uses a
' recordset released in a Finally block, and errors are shown in the status bar rather than
' rethrown.
Imports System
Imports System.Data
Imports System.Windows.Forms
Imports ObsaTix.Objets

Partial Module frmAssistantMiseEnService

    'Partie concernant la formulaire Assistant Mise en service

    Public Sub frmAssistantMiseEnService_bPrevisu_Click(ByVal pFormUID As String)
        ' Preview runs only when the input check returns an empty string or exactly
        ' "Gestionnaire"; any other text is treated as the reason information is missing and is
        ' shown by the Else branch. The check is evaluated again for each use.
        If frmAssistantMiseEnService_CheckSaisie(pFormUID) = "" Or frmAssistantMiseEnService_CheckSaisie(pFormUID).Equals("Gestionnaire") Then

            Dim myTypeLoc As String
            Dim myFrequ As Date
            Dim myFrequ2 As String

            Dim oFormOrigine As SAPbouiCOM.Form
            Dim oItemsOrigine As SAPbouiCOM.Items
            Dim oFormDest As SAPbouiCOM.Form = Nothing
            Dim oItemsDest As SAPbouiCOM.Items

            Try
                oFormOrigine = SBOforms.Item(pFormUID)
                oItemsOrigine = oFormOrigine.Items


                ' GenereDocs_Load(True) opens the generation form and returns its unique ID, which
                ' is used to fetch the form object. Freezing suspends redraw while fields are
                ' filled, so it has to be undone on both the normal and the error path or the form
                ' stays frozen.
                oFormDest = SBOforms.Item(frmGenereDocs.GenereDocs_Load(True))
                oItemsDest = oFormDest.Items
                oFormDest.Freeze(True)

                'Charger les bases

                oItemsDest.Item("DateDu").Specific.value = oItemsOrigine.Item("tDateDeb").Specific.value
                oItemsDest.Item("DateAu").Specific.value = oItemsOrigine.Item("tDateFIN").Specific.value
                ' The document date range is left blank, while the period fields take the
                ' assistant's start and end dates.
                oItemsDest.Item("DateDocDu").Specific.value = ""
                oItemsDest.Item("DateDocAu").Specific.value = ""

                'Checkboxes génération
                CType(oItemsDest.Item("cCdes").Specific, SAPbouiCOM.CheckBox).Checked = True
                CType(oItemsDest.Item("cLivr").Specific, SAPbouiCOM.CheckBox).Checked = True
                CType(oItemsDest.Item("cFact").Specific, SAPbouiCOM.CheckBox).Checked = True

                'Modèle
                CType(oItemsDest.Item("cModeleCon").Specific, SAPbouiCOM.ComboBox).Select("(tous)", SAPbouiCOM.BoSearchKey.psk_ByDescription)

                oFormDest.Freeze(False)

                ' The generate buttons are disabled after Freeze(False), so the form opened for
                ' the preview has its generation actions unavailable.
                oItemsDest.Item("bGenererS").Enabled = False
                oItemsDest.Item("bGenerer").Enabled = False
            Catch ex As Exception
                LorriNo.SBOTools.StatusBarSetText("LocaOne : frmAssistantMiseEnService_bPrevisu_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                ' A failure while preparing the destination form ends the preview here, so
                ' TraiteContrat is never called with a partly filled form.
                If oFormDest IsNot Nothing Then oFormDest.Freeze(False)
                Exit Sub
            End Try

            Try


                'Custom
                'Type de doc
                If Not CType(oItemsOrigine.Item("cTypeDoc").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then
                    ' An unselected document type is passed on as an empty string.
                    myTypeLoc = CType(oItemsOrigine.Item("cTypeDoc").Specific, SAPbouiCOM.ComboBox).Selected.Value
                Else
                    myTypeLoc = ""
                End If

                'Ajouter le chargement de la date
                myFrequ = CDate("01/01/1900")

                'Ajouter le chargement frequ unit
                If Not CType(oItemsOrigine.Item("cFrequUnit").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then
                    myFrequ2 = CType(oItemsOrigine.Item("cFrequUnit").Specific, SAPbouiCOM.ComboBox).Selected.Value
                Else
                    ' With no frequency unit selected, "M" is sent. The date argument next to the
                    ' quantity is always 01/01/1900, set above, and the template description is
                    ' looked up in OCTT by its cleaned name before TraiteContrat runs with the
                    ' destination form's ID, "-1", the business partner, the dates parsed by
                    ' DStr2Date and True when the terms combo holds "Y".
                    myFrequ2 = "M"
                End If

                'UPGRADE 23/09/2014
                'FRQENT 1.0.1 Ajout terme Echu
                'FRQENT 1.0.2 Modif avec code commun
                frmGenereDocs.TraiteContrat(oFormDest.UniqueID, "-1", frmAssistantMiseEnService_CardCode, modLocaOne.SBOTools.GetCardName(frmAssistantMiseEnService_CardCode), oItemsOrigine.Item("tNom").Specific.Value,
                LorriNo.SBOTools.GetSelectFromWhere("Descriptio", "OCTT", "TmpltName", "'" & ObsaTix.Objets.StrClean(CType(oItemsOrigine.Item("cModeleCon").Specific, SAPbouiCOM.ComboBox).Selected.Value) & "'"), myTypeLoc,
                  LorriNo.SBOTools.DStr2Date(oItemsOrigine.Item("tDateDeb").Specific.value), LorriNo.SBOTools.DStr2Date(oItemsOrigine.Item("tDateFIN").Specific.value),
                  myFrequ, oItemsOrigine.Item("tFrequQte").Specific.value, myFrequ2, oItemsOrigine.Item("tJourGen").Specific.value, frmAssistantMiseEnService_DevisModele_DocNum.ToString,
                  CType(oItemsOrigine.Item("cTermEchu").Specific, SAPbouiCOM.ComboBox).Selected.Value = "Y", True, Nothing, #1/1/1899#, "", Nothing)

            Catch ex As Exception
                ' Errors raised while reading the assistant's combos or inside TraiteContrat are
                ' only reported; the generation form opened above stays open.
                LorriNo.SBOTools.StatusBarSetText("LocaOne : frmAssistantMiseEnService_bPrevisu_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            End Try
        Else
            ' The reason text returned by the input check is embedded in the message.
            SBOapp.MessageBox("La prévisualisation est impossible car celle-ci manque d'information (" & frmAssistantMiseEnService_CheckSaisie(pFormUID) & ")", 1, "Ok")
        End If
    End Sub

    ''' <summary>
    ''' Refills cModeleCon with contract template names from OCTT, filtered by form type: location
    ''' forms take templates whose U_TypeLoc is 'L', service forms 'C' or 'P', study forms any other
    ''' or null value, and deleted templates are always excluded.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_LoadModeles(ByVal pFormUID As String)
        Dim myReq As String
        Dim myLocalForm As SAPbouiCOM.ComboBox
        Dim oRecordSet As SAPbobsCOM.Recordset = Nothing

        Try
            Select Case SBOforms.Item(pFormUID).TypeEx
                Case "IXVINOR_FAssMES" 'Location
                    myReq = "SELECT TmpltName FROM OCTT WHERE Deleted='N' and U_TypeLoc='L'"
                Case "IXVINOR_FAssMESP" 'Prestation
                    myReq = "SELECT TmpltName FROM OCTT WHERE Deleted='N' and (U_TypeLoc='C' or U_TypeLoc='P')"
                Case "IXVINOR_FAssMESE" 'Etude
                    myReq = "SELECT TmpltName FROM OCTT WHERE Deleted='N' and (U_TypeLoc IS NULL OR (U_TypeLoc<>'C' and U_TypeLoc<>'L' and U_TypeLoc<>'P'))"
                Case Else
                    myReq = "SELECT 'Type de form invalide'"
            End Select

            oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecordSet.DoQuery(myReq)

            myLocalForm = SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific
            ' Removing index 0 repeatedly empties the list whatever its size, because each removal
            ' shifts the remaining values down.
            While myLocalForm.ValidValues.Count > 0
                myLocalForm.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End While
            While Not oRecordSet.EoF
                ' The template name is both value and description, so Selected.Value in the
                ' preview is the name used for the OCTT lookup.
                myLocalForm.ValidValues.Add(oRecordSet.Fields.Item("TmpltName").Value.ToString, oRecordSet.Fields.Item("TmpltName").Value.ToString)
                oRecordSet.MoveNext()
            End While
        Catch ex As Exception
            LorriNo.SBOTools.StatusBarSetText("LocaOne : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        Finally
            ' Releasing the COM recordset frees the DI API object even when the query or the combo
            ' update fails.
            If oRecordSet IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)
        End Try
    End Sub

    ''' <summary>
    ''' Fills cOwner with each user in OUSR, keyed by internal key and shown by user name.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_LoadUsers(ByVal pFormUID As String)
        Dim myReq As String
        Dim oRecordSet As SAPbobsCOM.Recordset = Nothing
        Dim myLocalForm As SAPbouiCOM.ComboBox

        Try
            myReq = "SELECT INTERNAL_K, U_NAME FROM OUSR"

            oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecordSet.DoQuery(myReq)

            myLocalForm = SBOforms.Item(pFormUID).Items.Item("cOwner").Specific

            While myLocalForm.ValidValues.Count > 0
                myLocalForm.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End While
            ' The first entry has value 0 and stands for the connected user, ahead of the listed
            ' users.
            myLocalForm.ValidValues.Add(0, "(utilisateur connecté)")
            While Not oRecordSet.EoF
                myLocalForm.ValidValues.Add(oRecordSet.Fields.Item("INTERNAL_K").Value.ToString, oRecordSet.Fields.Item("U_NAME").Value.ToString)
                oRecordSet.MoveNext()
            End While
        Catch ex As Exception
            LorriNo.SBOTools.StatusBarSetText("LocaOne : frmAssistantMiseEnService_LoadUsers : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        Finally
            If oRecordSet IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)
        End Try
    End Sub

    ''' <summary>
    ''' Collects the equipment cards behind the rows selected in gSelection, stores their IDs in
    ''' frmAssistantMiseEnService_colListeFE and shows their descriptions in tInfos. Returns True on
    ''' success and False when no card is found or an error occurs; no return type is declared, so
    ''' the result comes back as Object.
    ''' </summary>
    Public Function frmAssistantMiseEnService_FindFE(ByVal pFormUID As String)
        Dim myRecordset As SAPbobsCOM.Recordset = Nothing
        Dim myGrid As SAPbouiCOM.Grid
        Dim myCurrentItem As String = ""
        Dim myInsId As String
        Dim myRequest As String = ""

        Try
            myRecordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            myGrid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            ' The shared list is cleared first, so it holds only cards from this call, even when
            ' the call ends with False.
            frmAssistantMiseEnService_colListeFE.Clear()

            Select Case frmAssistantMiseEnService_TypeDocSource
                Case "E" 'Etude
                    For i As Integer = 0 To myGrid.Rows.SelectedRows.Count - 1
                        ' For studies the grid's first column already holds the equipment card ID.
                        myInsId = myGrid.DataTable.GetValue(0, myGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))
                        myCurrentItem = myCurrentItem & GetInfosFE(myInsId) & vbNewLine
                        frmAssistantMiseEnService_colListeFE.Add(myInsId, Nothing, Nothing, Nothing)
                    Next i
                Case "L" 'Location
                    ' For deliveries, a card matches when its ItemCode joined to internalSN by
                    ' '@*@' equals the item code and serial number of a serial line based on one
                    ' of the selected deliveries (base type 15).
                    myRequest = "SELECT insID, internalSN FROM OINS WHERE (ItemCode+'@*@'+internalSN) IN (SELECT SRI1.ItemCode+'@*@'+OSRI.IntrSerial FROM SRI1 INNER JOIN OSRI ON OSRI.ItemCode=SRI1.ItemCode AND OSRI.SysSerial=SRI1.SysSerial WHERE (SRI1.BaseType = 15) AND SRI1.BaseEntry in ( "
                    For i As Integer = 0 To myGrid.Rows.SelectedRows.Count - 1
                        ' CInt forces each selected value to a whole number before it enters the
                        ' SQL text. With rows holding 12 and 15 the list reads "( 12,15," and the
                        ' trailing comma is cut below, giving "( 12,15))".
                        myRequest = myRequest & CInt(myGrid.DataTable.GetValue(0, myGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString & ","
                    Next i
                    myRecordset.DoQuery(myRequest.Substring(0, myRequest.Length - 1) & "))")
                    ' No matching card ends the method with False before tInfos is changed.
                    If myRecordset.EoF Then
                        LorriNo.SBOTools.SetStatusBarMessage("LocaOne : Impossible de trouver une fiche équipement associée au BL selectionné.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        Return False
                    End If
                    While Not myRecordset.EoF
                        myInsId = myRecordset.Fields.Item("insId").Value.ToString
                        myCurrentItem = myCurrentItem & GetInfosFE(myInsId) & vbNewLine
                        frmAssistantMiseEnService_colListeFE.Add(myInsId, Nothing, Nothing, Nothing)
                        myRecordset.MoveNext()
                    End While
                Case "G" 'Contrat

                    ' For contracts, cards come from the CTR1 lines of each selected contract.
                    myRequest = "SELECT OINS.insID, OINS.internalSN FROM OCTR INNER JOIN CTR1 ON CTR1.ContractID=OCTR.ContractID INNER JOIN OINS ON OINS.InsID=CTR1.InsID WHERE OCTR.ContractID IN ( "
                    For i As Integer = 0 To myGrid.Rows.SelectedRows.Count - 1
                        myRequest = myRequest & CInt(myGrid.DataTable.GetValue(0, myGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString & ","
                    Next i
                    ' Same trailing-comma trim as the delivery case, closing a single parenthesis
                    ' here.
                    myRequest = myRequest.Substring(0, myRequest.Length - 1) & ")"
                    myRecordset.DoQuery(myRequest)
                    If myRecordset.EoF Then
                        LorriNo.SBOTools.SetStatusBarMessage("LocaOne : Impossible de trouver une fiche équipement associée au contrat selectionné.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        Return False
                    End If
                    While Not myRecordset.EoF
                        myInsId = myRecordset.Fields.Item("insId").Value
                        myCurrentItem = myCurrentItem & GetInfosFE(myInsId) & vbNewLine
                        frmAssistantMiseEnService_colListeFE.Add(myInsId, Nothing, Nothing, Nothing)
                        myRecordset.MoveNext()
                    End While
            End Select

            ' Each card's text from GetInfosFE ends with a line break; a TypeDocSource other than
            ' E, L or G reaches this point with empty text and still returns True.
            tInfos.Value = myCurrentItem
            tInfosItem.Visible = True
            Return True
        Catch ex As Exception
            LorriNo.SBOTools.SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_FindFE : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Return False
        Finally
            ' The recordset is released on every exit, including the early False returns.
            If myRecordset IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(myRecordset)
        End Try
    End Function

End Module
