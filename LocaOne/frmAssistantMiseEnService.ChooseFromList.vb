' Handles choose-from-list selections on the service setup assistant form. Chosen values go into
' the form's user data sources, and each choice triggers the loads that depend on it. A customer
' choice stores its code and name, reloads the customer's bank details combo and reapplies that
' combo's selection. A request choice prefills the form from the matching OCTR contract row.
' Choosing an article in one of three matrix columns fills that row's price and discount. Both
' routes update the module-level frmAssistantMiseEnService_CardCode, so the customer code it holds
' comes from whichever route ran last.
Imports sbn = LorriNo
Imports LorriNo
Imports System.Runtime.Serialization.Formatters.Soap
Imports ObsaTix
Imports System.Data
Imports LoadPictures
Imports LoadInstallBase
Partial Module frmAssistantMiseEnService

    ''' <summary>
    ''' Routes the event by the type of the item that raised it: edit fields and matrices are
    ''' handled, and any other item type is ignored. Any exception is reported on the status bar and
    ''' not rethrown.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_ChooseFromList(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Try
            ' Events not tied to an item carry an empty ItemUID, and looking up an empty key in
            ' the form's items would fail.
            If pEvent.ItemUID = "" Then Exit Sub
            If SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_EDIT Then

                Dim sFIChoose As SAPbouiCOM.IChooseFromListEvent = pEvent
                Dim oFIEdit As SAPbouiCOM.EditText = SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific

                ' bCreerCh is enabled here and disabled again below when nothing was chosen, so
                ' after each list closes it shows whether the last choice returned a selection.
                SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = True

                ' SelectedObjects is Nothing when the list is closed without a choice. That case
                ' goes to the Else branch, which clears dependent fields.
                If ((sFIChoose.SelectedObjects) IsNot Nothing) Then

                    If pEvent.ItemUID = "tCardCode" Then
                        ' Only row 0 of the selection is read, with column 0 as the code and
                        ' column 1 as the name. A multiple selection therefore keeps just the
                        ' first record.
                        CType(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(oFIEdit.DataBind.Alias), SAPbouiCOM.IUserDataSource).Value = CType(sFIChoose.SelectedObjects, SAPbouiCOM.IDataTable).GetValue(0, 0).ToString
                        CType(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("NomClient"), SAPbouiCOM.IUserDataSource).Value = CType(sFIChoose.SelectedObjects, SAPbouiCOM.IDataTable).GetValue(1, 0).ToString
                        ' Kept in module state because
                        ' frmAssistantMiseEnService_PrerenseigneDemande also sets it, and the two
                        ' routes must agree on the current customer.
                        frmAssistantMiseEnService_CardCode = CType(sFIChoose.SelectedObjects, SAPbouiCOM.IDataTable).GetValue(0, 0).ToString

                        ShowContratsConditionsSpecifics(frmAssistantMiseEnService_CardCode)

                        ' chargement des rib clients
                        LoadCustomerRIB(pFormUID, "cRIB", frmAssistantMiseEnService_CardCode)

                        ' Runs after the combo is reloaded, so the selection logic sees the new
                        ' customer's bank details rather than the previous ones.
                        frmAssistantMiseEnService_cRIB_ComboSelect(pFormUID)

                    Else
                        ' Other edit fields copy the column named by the field's
                        ' ChooseFromListAlias, not a fixed column index.
                        CType(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(oFIEdit.DataBind.Alias), SAPbouiCOM.IUserDataSource).Value = CType(sFIChoose.SelectedObjects, SAPbouiCOM.IDataTable).GetValue(oFIEdit.ChooseFromListAlias, 0).ToString

                        If pEvent.ItemUID = "tModeleDoc" Then
                        ElseIf pEvent.ItemUID = "tDemande" Then

                            ' Choosing a request number fills the rest of the form from the
                            ' contract record.
                            frmAssistantMiseEnService_PrerenseigneDemande(pFormUID)

                        End If

                    End If

                Else

                    ' A cancelled choice disables creation until a new selection is made.
                    SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = False

                    If pEvent.ItemUID = "tCardCode" Then

                        ' Clearing both the combo and its RIB data source stops the previous
                        ' customer's bank details from staying selected when no customer is
                        ' chosen.
                        SBOtools.ClearComboBox(SBOforms.Item(pFormUID).Items.Item("cRIB").Specific)
                        CType(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("RIB"), SAPbouiCOM.IUserDataSource).ValueEx = ""

                        frmAssistantMiseEnService_cRIB_ComboSelect(pFormUID)

                    End If

                End If

            ElseIf SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_MATRIX Then

                Dim sFIChoose As SAPbouiCOM.IChooseFromListEvent = pEvent
                ' Declared as EditText because it holds the chosen matrix cell's editor, not the
                ' matrix itself.
                Dim oFIMatrix As SAPbouiCOM.EditText

                If ((sFIChoose.SelectedObjects) IsNot Nothing) Then

                    ' The Loc, Ent and Rac blocks are identical apart from the column suffix, so
                    ' any pricing change must be made in all three.
                    If CType(CType(SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, SAPbouiCOM.Matrix).Columns.Item(pEvent.ColUID), SAPbouiCOM.IColumn).UniqueID = "ArticleLoc" Then
                        Dim lValArticle As String = CType(sFIChoose.SelectedObjects, SAPbouiCOM.IDataTable).GetValue(0, 0).ToString
                        ' The customer is read from the tCardCode edit text on the form, not from
                        ' frmAssistantMiseEnService_CardCode.
                        Dim lValClient As String = SBOTools.GetValEditText(pFormUID, "tCardCode")

                        Dim lRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        oFIMatrix = ((((SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific).Columns.Item(pEvent.ColUID)).Cells.Item(pEvent.Row)).Specific)
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ArticleLoc").ValueEx = lValArticle

                        ' The price returned for this customer is the price the discount below is
                        ' measured against.
                        Dim LPriceClient As Double = SBOTools.GetItemPrice(lValArticle, lValClient, 0, Nothing)

                        ' Looks up the item's price in the price list assigned to the customer in
                        ' OCRD. Both values pass through Objets.StrClean before being concatenated
                        ' into the SQL.
                        lRecordSet.DoQuery("SELECT Price FROM ITM1 WHERE ItemCode='" & Objets.StrClean(lValArticle) & "' AND PriceList=(SELECT ListNum FROM OCRD WHERE CardCode='" & Objets.StrClean(lValClient) & "')")

                        Dim lBasePrice As Double
                        ' No row means the item has no entry in that list, or the customer has no
                        ' list. Using the customer price as the base then gives a discount of 0.
                        If lRecordSet.EoF Then
                            lBasePrice = LPriceClient
                        Else
                            lBasePrice = lRecordSet.Fields.Item(0).Value
                        End If
                        ' The recordset is a COM object and is released as soon as its single
                        ' value has been read.
                        Runtime.InteropServices.Marshal.ReleaseComObject(lRecordSet)

                        SBOTools.SetValEditText(pFormUID, pEvent.ItemUID, "PrixLoc", pEvent.Row, SBOTools.SBOStr(lBasePrice))
                        ' Discount percent is (base - customer) * 100 / base, so a base of 100 and
                        ' a customer price of 80 give 20. A zero base is guarded to 0 to avoid
                        ' dividing by zero, and a customer price above the base gives a negative
                        ' value.
                        SBOTools.SetValEditText(pFormUID, pEvent.ItemUID, "RemiseLoc", pEvent.Row, SBOTools.SBOStr(If(lBasePrice = 0, 0.0, (lBasePrice - LPriceClient) * 100 / lBasePrice)))

                        ' A failure when writing the cell is swallowed, so the price and discount
                        ' already written stay in place.
                        Try
                            oFIMatrix.Value = CType(sFIChoose.SelectedObjects, SAPbouiCOM.IDataTable).GetValue(0, 0).ToString
                        Catch ex As Exception
                        End Try
                    End If


                    ' Same pricing as the ArticleLoc block, written to the PrixEnt and RemiseEnt
                    ' columns.
                    If CType(CType(SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, SAPbouiCOM.Matrix).Columns.Item(pEvent.ColUID), SAPbouiCOM.IColumn).UniqueID = "ArticleEnt" Then
                        Dim lValArticle As String = CType(sFIChoose.SelectedObjects, SAPbouiCOM.IDataTable).GetValue(0, 0).ToString
                        Dim lValClient As String = SBOTools.GetValEditText(pFormUID, "tCardCode")

                        Dim lRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        oFIMatrix = ((((SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific).Columns.Item(pEvent.ColUID)).Cells.Item(pEvent.Row)).Specific)
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ArticleEnt").ValueEx = lValArticle

                        Dim LPriceClient As Double = SBOTools.GetItemPrice(lValArticle, lValClient, 0, Nothing)

                        lRecordSet.DoQuery("SELECT Price FROM ITM1 WHERE ItemCode='" & Objets.StrClean(lValArticle) & "' AND PriceList=(SELECT ListNum FROM OCRD WHERE CardCode='" & Objets.StrClean(lValClient) & "')")

                        Dim lBasePrice As Double
                        If lRecordSet.EoF Then
                            lBasePrice = LPriceClient
                        Else
                            lBasePrice = lRecordSet.Fields.Item(0).Value
                        End If
                        Runtime.InteropServices.Marshal.ReleaseComObject(lRecordSet)

                        SBOTools.SetValEditText(pFormUID, pEvent.ItemUID, "PrixEnt", pEvent.Row, SBOTools.SBOStr(lBasePrice))
                        SBOTools.SetValEditText(pFormUID, pEvent.ItemUID, "RemiseEnt", pEvent.Row, SBOTools.SBOStr(If(lBasePrice = 0, 0.0, (lBasePrice - LPriceClient) * 100 / lBasePrice)))

                        Try
                            oFIMatrix.Value = CType(sFIChoose.SelectedObjects, SAPbouiCOM.IDataTable).GetValue(0, 0).ToString
                        Catch ex As Exception
                        End Try
                    End If

                    ' Same pricing again, written to the PrixRac and RemiseRac columns.
                    If CType(CType(SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, SAPbouiCOM.Matrix).Columns.Item(pEvent.ColUID), SAPbouiCOM.IColumn).UniqueID = "ArticleRac" Then
                        Dim lValArticle As String = CType(sFIChoose.SelectedObjects, SAPbouiCOM.IDataTable).GetValue(0, 0).ToString
                        Dim lValClient As String = SBOTools.GetValEditText(pFormUID, "tCardCode")

                        Dim lRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        oFIMatrix = ((((SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific).Columns.Item(pEvent.ColUID)).Cells.Item(pEvent.Row)).Specific)
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ArticleRac").ValueEx = lValArticle

                        Dim LPriceClient As Double = SBOTools.GetItemPrice(lValArticle, lValClient, 0, Nothing)

                        lRecordSet.DoQuery("SELECT Price FROM ITM1 WHERE ItemCode='" & Objets.StrClean(lValArticle) & "' AND PriceList=(SELECT ListNum FROM OCRD WHERE CardCode='" & Objets.StrClean(lValClient) & "')")

                        Dim lBasePrice As Double
                        If lRecordSet.EoF Then
                            lBasePrice = LPriceClient
                        Else
                            lBasePrice = lRecordSet.Fields.Item(0).Value
                        End If
                        Runtime.InteropServices.Marshal.ReleaseComObject(lRecordSet)

                        SBOTools.SetValEditText(pFormUID, pEvent.ItemUID, "PrixRac", pEvent.Row, SBOTools.SBOStr(lBasePrice))
                        SBOTools.SetValEditText(pFormUID, pEvent.ItemUID, "RemiseRac", pEvent.Row, SBOTools.SBOStr(If(lBasePrice = 0, 0.0, (lBasePrice - LPriceClient) * 100 / lBasePrice)))

                        Try
                            oFIMatrix.Value = CType(sFIChoose.SelectedObjects, SAPbouiCOM.IDataTable).GetValue(0, 0).ToString
                        Catch ex As Exception
                        End Try
                    End If


                End If
            End If
        Catch ex As Exception
            ' The stack trace is included in the status bar message because the error goes no
            ' further than this handler.
            SBOtools.StatusBarSetText("LocaOne : frmAssistantMiseEnService_ChooseFromList : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the OCTR contract whose ContractID equals the NumDemande data source and copies its
    ''' template, dates, customer code and customer name into the form. It ends by refreshing the
    ''' bank details selection and the form's selection load in both outcomes.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_PrerenseigneDemande(ByVal pFormUID As String)

        Dim lRSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        lRSet.DoQuery("Select Remarks2, cstmrCode, CntrcTmplt, StartDate, EndDate,cstmrName  from OCTR where ContractID='" & Objets.StrClean(sbn.SBOTools.GetValDataSource(pFormUID, "NumDemande")) & "'")

        If lRSet.EoF = False Then

            Dim lNom = CType(lRSet.Fields.Item(0).Value, String).ToString
            ' Drops the text up to the first colon and the character after it, so "Ref: Dupont"
            ' has its colon at index 3, starts at 5 and gives "Dupont". Math.Min keeps the start
            ' within the string when the colon is near the end, so "Ab:" gives "". A colon at
            ' index 0 is not stripped.
            If lNom.IndexOf(":") > 0 Then lNom = lNom.Substring(Math.Min(lNom.IndexOf(":") + 2, lNom.Length))

            CType(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ModeleCon"), SAPbouiCOM.IUserDataSource).Value = CType(lRSet.Fields.Item(2).Value, String).ToString
            ' ModeleCon and DateMES are set before the template combo handler runs with False.
            ' DateFIN is written after that call, so the contract's end date is what remains in
            ' that field.
            CType(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateMES"), SAPbouiCOM.IUserDataSource).Value = lRSet.Fields.Item(3).Value
            frmAssistantMiseEnService_cModeleCon_ComboSelect(pFormUID, False)

            CType(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateFIN"), SAPbouiCOM.IUserDataSource).Value = lRSet.Fields.Item(4).Value
            CType(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Client"), SAPbouiCOM.IUserDataSource).Value = lRSet.Fields.Item(1).Value
            CType(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("NomClient"), SAPbouiCOM.IUserDataSource).Value = lRSet.Fields.Item(5).Value
            CType(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Nom"), SAPbouiCOM.IUserDataSource).Value = lNom
            ' Keeps the shared customer code in step with the contract's customer, as the
            ' tCardCode route does.
            frmAssistantMiseEnService_CardCode = lRSet.Fields.Item(1).Value

            ' chargement des rib clients
            LoadCustomerRIB(pFormUID, "cRIB", lRSet.Fields.Item(1).Value)

            ' renseigne adresse si refacturation client
            frmAssistantMiseEnService_RenseigneAdresse(Nothing, pFormUID, Nothing)
        Else

            ' With no matching contract, every prefilled field and the shared customer code are
            ' emptied, so nothing from an earlier request remains.
            CType(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ModeleCon"), SAPbouiCOM.IUserDataSource).Value = ""
            CType(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateMES"), SAPbouiCOM.IUserDataSource).Value = ""
            CType(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateFIN"), SAPbouiCOM.IUserDataSource).Value = ""
            CType(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Client"), SAPbouiCOM.IUserDataSource).Value = ""
            CType(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("NomClient"), SAPbouiCOM.IUserDataSource).Value = ""
            CType(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Nom"), SAPbouiCOM.IUserDataSource).Value = ""
            frmAssistantMiseEnService_CardCode = ""

            ' chargement des rib clients
            LoadCustomerRIB(pFormUID, "cRIB", "")
        End If
        ' Released only after both branches, since each branch still reads fields from the
        ' recordset.
        Runtime.InteropServices.Marshal.ReleaseComObject(lRSet)

        ' Runs in both branches so the bank details selection always matches the combo that was
        ' just reloaded.
        frmAssistantMiseEnService_cRIB_ComboSelect(pFormUID)

        frmAssistantMiseEnService_LoadSelect(pFormUID, False)

    End Sub


End Module
