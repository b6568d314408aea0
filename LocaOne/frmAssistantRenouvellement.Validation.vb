' Builds a sales quotation from the renewal wizard and routes the wizard's final validation. The
' generator reads header values from the form's controls and picks the document series from row
' "1" of the parameters user table, according to the form type. It then writes two text lines and
' walks the "mDevis" matrix, emitting per row a description line, a rental line, a maintenance
' line and possibly an extra line. Some header fields are copied from the quotation linked to the
' current contract before the document is added. On success the new DocEntry and DocNum are kept
' in module-level variables.
Imports LorriNo.Objets
Imports LorriNo.SBOTools
Imports LorriNo.SBOStrings

Imports ObsaTix.Objets
Imports LorriNo

Partial Module frmAssistantRenouvellement

    '**********************************************************************************
    '   Function   : frmAssistantRenouvellement_GenereDevisModele()
    '   Descrption : Genere le devis modele
    '   Parametres : pFormUID
    '   Retourne   : boolean 
    '**********************************************************************************

    Public Function frmAssistantRenouvellement_GenereDevisModele(ByVal pFormUID As String) As Boolean
        ' Any exception is reported on the status bar and returns False; since the document is
        ' only added near the end, a failure before that leaves nothing in the database.
        Try
            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
            Dim oItems As SAPbouiCOM.Items = oForm.Items


            Dim oDI_Devis As SAPbobsCOM.Documents
            oDI_Devis = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
            ' This second quotation object is only loaded to copy header values from the
            ' contract's existing quotation, never added.
            Dim oDI_DevisAvoir As SAPbobsCOM.Documents
            oDI_DevisAvoir = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)

            Dim mDevis As SAPbouiCOM.Matrix
            mDevis = oItems.Item("mDevis").Specific
            Dim oQteRecordset As SAPbobsCOM.Recordset
            oQteRecordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' The frequency quantity is applied to every priced line, both as its Quantity and as
            ' the multiplier of an explicit LineTotal; non-numeric text fails the conversion and
            ' lands in the Catch.
            Dim Qte As Integer = oItems.Item("tFrequQte").Specific.Value
            Dim SlpCode As String = GetValComboBox(pFormUID, "cCommercia")

            Dim Descrip As String = ""
            ' Takes the description of the contract template chosen in "cModeleCon"; if no
            ' template matches, the heading line stays empty.
            oQteRecordset.DoQuery("SELECT Descriptio FROM OCTT WHERE TmpltName='" & StrClean(GetValComboBox(pFormUID, "cModeleCon")) & "'")
            If oQteRecordset.EoF = False Then Descrip = oQteRecordset.Fields.Item("Descriptio").Value.ToString()
            ' For the "IXVINOR_FAssREND" form type the heading is fixed, whatever the template
            ' says.
            If oForm.TypeEx = "IXVINOR_FAssREND" Then Descrip = "LOCATION FULL SERVICE"
            ' Loads row "1" of the parameters table so the series fields read just below come from
            ' that row.
            SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").GetByKey("1")
            ' Only "IXVINOR_FAssRENE" uses U_SoucheE; every other form type falls back to
            ' U_Souche.
            Select Case SBOforms.Item(pFormUID).TypeEx
                Case "IXVINOR_FAssREN"
                    oDI_Devis.Series = SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_Souche").Value.ToString
                Case "IXVINOR_FAssRENE"
                    oDI_Devis.Series = SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_SoucheE").Value.ToString
                Case Else
                    oDI_Devis.Series = SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_Souche").Value.ToString
            End Select

            oDI_Devis.CardCode = oItems.Item("tCardCode").Specific.Value
            oDI_Devis.ShipToCode = CType(oItems.Item("cAdrLiv").Specific, SAPbouiCOM.ComboBox).Selected.Value

            oDI_Devis.SalesPersonCode = SlpCode

            oDI_Devis.NumAtCard = oItems.Item("tNumAtCard").Specific.Value
            oDI_Devis.PaymentMethod = CType(oItems.Item("cModPay").Specific, SAPbouiCOM.ComboBox).Selected.Value
            oDI_Devis.PaymentGroupCode = CType(oItems.Item("cCdtPay").Specific, SAPbouiCOM.ComboBox).Selected.Value

            ' The matrix and its price, discount and net-price columns are stored in module-level
            ' variables, so they stay set after this call returns.
            frmAssistantRenouvellement_mDevis = oItems.Item("mDevis").Specific

            frmAssistantRenouvellement_DevisModel_ColPrixLoc = frmAssistantRenouvellement_mDevis.Columns.Item("PrixLoc")
            frmAssistantRenouvellement_DevisModel_ColRemiseLoc = frmAssistantRenouvellement_mDevis.Columns.Item("RemiseLoc")
            frmAssistantRenouvellement_DevisModel_ColPrixNetLoc = frmAssistantRenouvellement_mDevis.Columns.Item("PrixNetLoc")
            frmAssistantRenouvellement_DevisModel_ColPrixEnt = frmAssistantRenouvellement_mDevis.Columns.Item("PrixEnt")
            frmAssistantRenouvellement_DevisModel_ColRemiseEnt = frmAssistantRenouvellement_mDevis.Columns.Item("RemiseEnt")
            frmAssistantRenouvellement_DevisModel_ColPrixNetEnt = frmAssistantRenouvellement_mDevis.Columns.Item("PrixNetEnt")
            frmAssistantRenouvellement_DevisModel_ColPrixRac = frmAssistantRenouvellement_mDevis.Columns.Item("PrixRac")
            frmAssistantRenouvellement_DevisModel_ColRemiseRac = frmAssistantRenouvellement_mDevis.Columns.Item("RemiseRac")
            frmAssistantRenouvellement_DevisModel_ColPrixNetRac = frmAssistantRenouvellement_mDevis.Columns.Item("PrixNetRac")
            Dim i As Integer = 1
            ' Lines always has one current line; each .Add() appends a new empty line and makes it
            ' current, so fields are set first and Add closes them.
            With oDI_Devis.Lines
                ' Lines with item code "-" carry only text: first the contract heading, then the
                ' site name.
                .ItemCode = "-"
                .ItemDescription = Descrip.ToUpper
                .SalesPersonCode = SlpCode
                .Add()
                .ItemCode = "-"
                .ItemDescription = "SITE : " & oItems.Item("tNom").Specific.value.ToString.ToUpper
                .SalesPersonCode = SlpCode
                .Add()


                ' Example: on "IXVINOR_FAssREN" with two rows and the option checked only on row
                ' 1, the quotation holds 2 text lines, then description, rental, maintenance and
                ' option for row 1, then description, rental and maintenance for row 2: 9 lines.
                While i <= mDevis.RowCount
                    .ItemCode = "-"
                    ' If the machine code is not found in OITM, no description is set on this text
                    ' line.
                    oQteRecordset.DoQuery("SELECT ItemName FROM OITM WHERE ItemCode='" & StrClean(mDevis.Columns.Item("Machine").Cells.Item(i).Specific.Value.ToString) & "'")
                    If oQteRecordset.EoF = False Then
                        .ItemDescription = oQteRecordset.Fields.Item("ItemName").Value.ToString() & " N° " & mDevis.Columns.Item("NumSerie").Cells.Item(i).Specific.Value.ToString()
                    End If

                    .SalesPersonCode = SlpCode
                    .Add()

                    ' The rental line is written only for the REN and REND form types; RENE goes
                    ' straight to maintenance.
                    If oForm.TypeEx = "IXVINOR_FAssREN" OrElse oForm.TypeEx = "IXVINOR_FAssREND" Then
                        .ItemCode = mDevis.Columns.Item("ArticleLoc").Cells.Item(i).Specific.Value.ToString
                        .UnitPrice = SBOVal(frmAssistantRenouvellement_DevisModel_ColPrixLoc.Cells.Item(i).Specific.Value.ToString)
                        ' With a zero discount only the unit price is given and the total is left
                        ' to the document. Otherwise an explicit LineTotal is set: net price 45.5
                        ' with Qte 3 gives 136.5.
                        If SBOVal(CType(frmAssistantRenouvellement_DevisModel_ColRemiseLoc.Cells.Item(i).Specific, SAPbouiCOM.EditText).Value) <> 0 Then
                            .DiscountPercent = SBOVal(frmAssistantRenouvellement_DevisModel_ColRemiseLoc.Cells.Item(i).Specific.Value.ToString)
                            .LineTotal = SBOVal(frmAssistantRenouvellement_DevisModel_ColPrixNetLoc.Cells.Item(i).Specific.Value.ToString) * Qte
                        End If
                        ' The machine's serial number is stored on each priced line of its row.
                        .UserFields.Fields.Item("U_IXVINOR_SERIAL").Value = mDevis.Columns.Item("NumSerie").Cells.Item(i).Specific.Value.ToString()
                        .Quantity = Qte
                        .SalesPersonCode = SlpCode
                        .Add()
                    End If

                    ' The maintenance line is written for every row and every form type, priced
                    ' like the rental line.
                    .ItemCode = mDevis.Columns.Item("ArticleEnt").Cells.Item(i).Specific.Value.ToString
                    .UnitPrice = SBOVal(frmAssistantRenouvellement_DevisModel_ColPrixEnt.Cells.Item(i).Specific.Value.ToString)
                    If SBOVal(CType(frmAssistantRenouvellement_DevisModel_ColRemiseEnt.Cells.Item(i).Specific, SAPbouiCOM.EditText).Value) <> 0 Then
                        .DiscountPercent = SBOVal(frmAssistantRenouvellement_DevisModel_ColRemiseEnt.Cells.Item(i).Specific.Value.ToString)
                        .LineTotal = SBOVal(frmAssistantRenouvellement_DevisModel_ColPrixNetEnt.Cells.Item(i).Specific.Value.ToString) * Qte
                    End If
                    .UserFields.Fields.Item("U_IXVINOR_SERIAL").Value = mDevis.Columns.Item("NumSerie").Cells.Item(i).Specific.Value.ToString()
                    .Quantity = Qte
                    .SalesPersonCode = SlpCode
                    ' The extra line exists only on "IXVINOR_FAssREN" with "OptionRac" checked;
                    ' the Add just inside closes the maintenance line first.
                    If oForm.TypeEx = "IXVINOR_FAssREN" Then
                        If CType(mDevis.Columns.Item("OptionRac").Cells.Item(i).Specific, SAPbouiCOM.CheckBox).Checked = True Then
                            .Add()
                            .ItemCode = mDevis.Columns.Item("ArticleRac").Cells.Item(i).Specific.Value.ToString
                            .UnitPrice = SBOVal(frmAssistantRenouvellement_DevisModel_ColPrixRac.Cells.Item(i).Specific.Value.ToString)
                            If SBOVal(CType(frmAssistantRenouvellement_DevisModel_ColRemiseRac.Cells.Item(i).Specific, SAPbouiCOM.EditText).Value) <> 0 Then
                                .DiscountPercent = SBOVal(frmAssistantRenouvellement_DevisModel_ColRemiseRac.Cells.Item(i).Specific.Value.ToString)
                                .LineTotal = SBOVal(frmAssistantRenouvellement_DevisModel_ColPrixNetRac.Cells.Item(i).Specific.Value.ToString) * Qte
                            End If
                            .UserFields.Fields.Item("U_IXVINOR_SERIAL").Value = mDevis.Columns.Item("NumSerie").Cells.Item(i).Specific.Value.ToString()
                            .Quantity = Qte
                            .SalesPersonCode = SlpCode
                        End If
                    End If

                    ' No Add after the last row, so the document does not end with an empty line;
                    ' the last filled line stays current and is saved as is.
                    If i < mDevis.RowCount Then .Add()
                    i += 1
                End While
            End With
            ' Finds the DocEntry of the quotation whose DocNum is stored on the contract row for
            ' "NumContrat"; if none is found or GetByKey fails, these header fields keep their
            ' defaults.
            oQteRecordset.DoQuery("SELECT DocEntry FROM OQUT WHERE DocNum in (Select U_NumDevis from [@IXVINOR_ContratService] where code ='" & StrClean(GetValDataSource(pFormUID, "NumContrat", True)) & "')")
            If Not oQteRecordset.EoF Then
                If oDI_DevisAvoir.GetByKey(oQteRecordset.Fields.Item(0).Value.ToString()) Then
                    oDI_Devis.TransportationCode = oDI_DevisAvoir.TransportationCode
                    oDI_Devis.PayToCode = oDI_DevisAvoir.PayToCode
                    oDI_Devis.Address = oDI_DevisAvoir.Address
                    oDI_Devis.BPChannelCode = oDI_DevisAvoir.BPChannelCode
                    oDI_Devis.BPChannelContact = oDI_DevisAvoir.BPChannelContact
                    oDI_Devis.Project = oDI_DevisAvoir.Project
                    oDI_Devis.Indicator = oDI_DevisAvoir.Indicator
                    oDI_Devis.FederalTaxID = oDI_DevisAvoir.FederalTaxID
                    oDI_Devis.JournalMemo = oDI_DevisAvoir.JournalMemo
                    oDI_Devis.UserFields.Fields.Item("U_DEP_LIV").Value = oDI_DevisAvoir.UserFields.Fields.Item("U_DEP_LIV").Value
                End If
            End If
            ' The market field is written only when a market is selected.
            If GetValComboBox(pFormUID, "cMarche") <> "" Then
                oDI_Devis.UserFields.Fields.Item("U_MARCHE").Value = GetValComboBox(pFormUID, "cMarche")
            End If

            ' Add returns 0 on success; any other code shows the DI API's last error text and
            ' returns False.
            Dim lRetCode As Integer = oDI_Devis.Add()
            If lRetCode = 0 Then
                ' GetNewObjectKey gives the new DocEntry; DocNum is read back from OQUT because
                ' the series assigns it at Add.
                frmAssistantRenouvellement_DevisModele_DocEntry = SBOcomp.GetNewObjectKey
                oQteRecordset.DoQuery("SELECT DocNum FROM OQUT WHERE DocEntry=" & frmAssistantRenouvellement_DevisModele_DocEntry.ToString)
                frmAssistantRenouvellement_DevisModele_DocNum = oQteRecordset.Fields.Item("DocNum").Value
                Return True
            Else
                SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_GenereDevisModele : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Return False
            End If

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_GenereDevisModele : " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the tab 4 check, then the tab 5 check, stopping at the first failure, then hands off by
    ''' "cTypeSelec": "L", "E" or "C". Any other value does nothing, and exceptions are only shown
    ''' on the status bar.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_Validation(pFormUID As String)
        Try
            If frmAssistantRenouvellement_VerifTab4(pFormUID) = False Then Exit Sub
            If frmAssistantRenouvellement_VerifTab5(pFormUID) = False Then Exit Sub
            Select Case CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value
                Case "L" : frmAssistantRenouvellement_ValidationBL(pFormUID)
                Case "E" : frmAssistantRenouvellement_ValidationFE(pFormUID)
                Case "C" : frmAssistantRenouvellement_ValidationCS(pFormUID)
            End Select
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_Validation : " & ex.Message & vbCrLf & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub
End Module
