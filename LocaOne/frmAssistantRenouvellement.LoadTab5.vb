' Fills the renewal assistant's quotation tab for the customer in "tCardCode". It reads the
' quotation number stored on the selected service contract, then fills and preselects the sales
' employee, market, delivery address, payment method and payment terms combos. Where a quotation
' exists, the defaults come from it; otherwise they come from the business partner record. It then
' fills the "mDevis" matrix with one row per selected serial-numbered item and a price and
' percentage for each of its three linked articles. The module flag
' frmAssistantRenouvellement_DevisPreRempli limits this to one fill, and
' frmAssistantRenouvellement_colListeFE must already hold the selected IDs.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports LorriNo
Imports LorriNo.SBOTools
Imports ObsaTix.Objets

Partial Module frmAssistantRenouvellement

    ''' <summary>
    ''' Runs every step inside one Try, so any failure is shown in the status bar and the tab is
    ''' left as far as it was filled.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_LoadTab5(ByVal pFormUID As String)
        Try
            Dim oItems As SAPbouiCOM.Items
            Dim oRecordSet, oRecordSetItem As Recordset
            Dim oCdAdrLiv, oCdCommercial, oCdMarche, oCdCdtPay, oCdModPay As ComboBox
            Dim Sql, ArticleLoc, ArticleEnt, ArticleRac As String
            Dim CardCode As String
            Dim DocEnt As String
            Dim I, NumPL As Integer
            Dim oMatrix As Matrix
            Dim PrixUnitLoc, PrixUnitEnt, PrixUnitRac, Price As Double
            Dim oGrid As Grid

            oItems = SBOforms.Item(pFormUID).Items
            oCdCommercial = oItems.Item("cCommercia").Specific
            oCdMarche = oItems.Item("cMarche").Specific
            oCdAdrLiv = oItems.Item("cAdrLiv").Specific
            oCdCdtPay = oItems.Item("cCdtPay").Specific
            oCdModPay = oItems.Item("cModPay").Specific
            oMatrix = oItems.Item("mDevis").Specific
            oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecordSetItem = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' NumPL stays -1 when no customer or quotation row is found below, and is then used as
            ' is in the ITM1 price-list lookups.
            NumPL = -1
            ' A Nothing DocEnt means no quotation is linked; each later If on it then takes the
            ' business partner defaults.
            DocEnt = Nothing
            '***************************************************************************************************************************************
            'Remplissage du document de référence
            '***************************************************************************************************************************************
            If frmAssistantRenouvellement_DevisPreRempli Then Exit Sub
            ' The flag is set before any filling, so a later exception still keeps later calls
            ' from filling again.
            frmAssistantRenouvellement_DevisPreRempli = True

            ' For form type "IXVINOR_FAssREND" with selection type "C", the contract code is the
            ' first column of the first selected "gSelection" row; with no selected row the lookup
            ' raises into the outer Catch. Every other case reads the "NumContrat" data source.
            If SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssREND" And CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value = "C" Then
                oGrid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
                oRecordSet.DoQuery("Select U_NumDevis from [@IXVINOR_ContratService] where code='" & StrClean(oGrid.DataTable.GetValue(0, oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString) & "'")
            Else
                oRecordSet.DoQuery("Select U_NumDevis from [@IXVINOR_ContratService] where code='" & StrClean(SBOTools.GetValDataSource(pFormUID, "NumContrat", True)) & "'")
            End If
            ' Only the first matching contract row is used.
            If Not oRecordSet.EoF Then DocEnt = oRecordSet.Fields.Item(0).Value.ToString

            CardCode = oItems.Item("tCardCode").Specific.Value.ToString
            SBOTools.ClearComboBox(oCdCommercial)
            ' Lists only sales employees that are not locked, sorted by name, with the code as
            ' value.
            oRecordSet.DoQuery("SELECT SlpCode, SlpName FROM OSLP WHERE Locked<>'Y' ORDER BY SlpName")
            While Not oRecordSet.EoF
                oCdCommercial.ValidValues.Add(oRecordSet.Fields.Item("SlpCode").Value.ToString, oRecordSet.Fields.Item("SlpName").Value.ToString)
                oRecordSet.MoveNext()
            End While

            Try
                ' Any failure here, such as no quotation or a market not in the combo's list, is
                ' swallowed and leaves the market combo unchanged.
                oCdMarche.SelectExclusive(SBOTools.GetSelect("Select U_Marche from OQUT where DocNum = '" & StrClean(DocEnt) & "'"), SAPbouiCOM.BoSearchKey.psk_ByValue)
            Catch ex As Exception
            End Try
            ' The preselected sales employee comes from the quotation when one is linked,
            ' otherwise from the customer record.
            If DocEnt Is Nothing Then
                oRecordSet.DoQuery("SELECT SlpCode FROM OCRD WHERE CardCode='" & StrClean(CardCode) & "'")
            Else
                oRecordSet.DoQuery("SELECT SlpCode FROM OQUT WHERE DocNum='" & StrClean(DocEnt) & "'")
            End If
            If Not oRecordSet.EoF Then
                Try
                    ' A code missing from the combo's list throws and is ignored, leaving no
                    ' selection.
                    oCdCommercial.Select(oRecordSet.Fields.Item("SlpCode").Value.ToString, SAPbouiCOM.BoSearchKey.psk_ByValue)
                Catch ex As Exception

                End Try
            End If
            SBOTools.ClearComboBox(oCdAdrLiv)
            ' Only ship-to addresses ('S') of the customer are listed; the address name is both
            ' value and description.
            oRecordSet.DoQuery("SELECT Address FROM CRD1 WHERE AdresType='S' AND CardCode='" & StrClean(CardCode) & "' ORDER BY Address")
            While Not oRecordSet.EoF
                oCdAdrLiv.ValidValues.Add(oRecordSet.Fields.Item("Address").Value.ToString, oRecordSet.Fields.Item("Address").Value.ToString)
                oRecordSet.MoveNext()
            End While
            If DocEnt Is Nothing Then
                ' Both queries return the same three positions (0 ship-to address, 1 price list, 2
                ' customer reference). The customer branch returns an empty reference, so
                ' "tNumAtCard" is cleared when no quotation is linked.
                oRecordSet.DoQuery("SELECT ShipToDef, ListNum,'' as NumAtCard FROM OCRD WHERE CardCode='" & StrClean(CardCode) & "'")
            Else
                oRecordSet.DoQuery("SELECT OQUT.ShipToCode, OCRD.ListNum, OQUT.NumAtCard FROM OQUT inner join OCRD on OCRD.CardCode= OQUT.CardCode WHERE DocNum='" & StrClean(DocEnt) & "'")
            End If

            If Not oRecordSet.EoF Then
                ' The price list number is kept for the ITM1 lookups in the matrix loop.
                NumPL = CInt(GetStr(oRecordSet.Fields.Item(1).Value, False))
                SBOTools.SetValEditText(pFormUID, "tNumAtCard", CStr(oRecordSet.Fields.Item(2).Value), False)
                Try
                    oCdAdrLiv.Select(oRecordSet.Fields.Item(0).Value.ToString, SAPbouiCOM.BoSearchKey.psk_ByValue)
                Catch ex As Exception
                End Try
            End If
            SBOTools.ClearComboBox(oCdModPay)
            ' Only payment methods assigned to this customer are offered, with their descriptions
            ' from OPYM.
            oRecordSet.DoQuery("Select PymCode,Descript from CRD2 Inner Join OPYM on Crd2.PymCode=OPYM.PayMethCod where CardCode='" & StrClean(CardCode) & "' ")
            While Not oRecordSet.EoF
                oCdModPay.ValidValues.Add(oRecordSet.Fields.Item("PymCode").Value.ToString, oRecordSet.Fields.Item("Descript").Value.ToString)
                oRecordSet.MoveNext()
            End While
            ' The union tags the customer's own non-empty value with 0 and the parameter table
            ' default with 1. Ordering by that tag makes the first row the customer value when
            ' set. Example: a blank customer value is filtered out, so the default is the first
            ' row. Only that first row is read.
            oRecordSet.DoQuery("SELECT 0, U_IXVINOR_CntModPay FROM OCRD WHERE CardCode='" & StrClean(CardCode) & "' and isnull(U_IXVINOR_CntModPay,'')<>'' union all select 1, U_DfModPay from [@IXVINOR_LocaOne_Params] order by 1 ")
            If Not oRecordSet.EoF Then
                Try
                    oCdModPay.Select(oRecordSet.Fields.Item(1).Value.ToString, SAPbouiCOM.BoSearchKey.psk_ByValue)
                Catch ex As Exception
                End Try
            End If
            SBOTools.ClearComboBox(oCdCdtPay)
            oRecordSet.DoQuery("Select GroupNum,PymntGroup from OCTG order by 2")
            While Not oRecordSet.EoF
                oCdCdtPay.ValidValues.Add(oRecordSet.Fields.Item("GroupNum").Value.ToString, oRecordSet.Fields.Item("PymntGroup").Value.ToString)
                oRecordSet.MoveNext()
            End While
            ' Same customer-first, then parameter-default ordering as for the payment method,
            ' applied to payment terms.
            oRecordSet.DoQuery("SELECT 0, U_IXVINOR_CntCdtPay FROM OCRD WHERE CardCode='" & StrClean(CardCode) & "' and isnull(U_IXVINOR_CntCdtPay,'')<>'' union all select 1, U_DfCdtPay from [@IXVINOR_LocaOne_Params] order by 1 ")
            If Not oRecordSet.EoF Then
                Try
                    oCdCdtPay.Select(oRecordSet.Fields.Item(1).Value.ToString, SAPbouiCOM.BoSearchKey.psk_ByValue)
                Catch ex As Exception
                End Try
            End If

            ' For form type "IXVINOR_FAssRENE" these columns are hidden but still filled by the
            ' loop below.
            If SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssRENE" Then
                oMatrix.Columns.Item("ArticleLoc").Visible = False
                oMatrix.Columns.Item("PrixLoc").Visible = False
                oMatrix.Columns.Item("OptionRac").Visible = False
                oMatrix.Columns.Item("ArticleRac").Visible = False
                oMatrix.Columns.Item("PrixRac").Visible = False
            End If
            oMatrix.Clear()
            Sql = "SELECT OITM.ItemCode, InternalSN, U_IXVINOR_ArtLoc, U_IXVINOR_ArtEnt, U_IXVINOR_ArtRac FROM OINS INNER JOIN OITM ON OITM.ItemCode=OINS.ItemCode " & _
                    "INNER JOIN OITB ON OITB.ItmsGrpCod=OITM.ItmsGrpCod " & _
                    "WHERE InsID IN ("
            ' Builds the IN list from the collection, e.g. IDs 12 and 15 give "12, 15, " trimmed
            ' to "12, 15)". With an empty collection the trim removes " (" instead and the query
            ' raises into the outer Catch.
            For Each I In frmAssistantRenouvellement_colListeFE
                Sql = Sql & I.ToString & ", "
            Next
            Sql = Left(Sql, Sql.Length - 2) & ")"
            ' Keeps only items whose group name starts with A, IMO or OCC.
            Sql = Sql & " AND (OITB.ItmsGrpNam LIKE 'A%' OR OITB.ItmsGrpNam LIKE 'IMO%' OR OITB.ItmsGrpNam LIKE 'OCC%')"
            oRecordSet.DoQuery(Sql)
            ' One row is added up front and another only when a next record exists, so no empty
            ' row trails the data; with no records the matrix holds a single empty row.
            oMatrix.AddRow()
            While Not oRecordSet.EoF
                oMatrix.Columns.Item("Machine").Cells.Item(oMatrix.RowCount).Specific.value = oRecordSet.Fields.Item("ItemCode").Value.ToString
                oMatrix.Columns.Item("NumSerie").Cells.Item(oMatrix.RowCount).Specific.value = oRecordSet.Fields.Item("InternalSN").Value.ToString
                ArticleLoc = oRecordSet.Fields.Item("U_IXVINOR_ArtLoc").Value.ToString
                oMatrix.Columns.Item("ArticleLoc").Cells.Item(oMatrix.RowCount).Specific.value = ArticleLoc
                If Not ArticleLoc = "" Then
                    ' Price starts from GetItemPrice's value. A row in the customer's price list
                    ' (NumPL) replaces it, and a customer special price with Discount=0 in OSPP
                    ' overrides both. The value from GetItemPrice is kept for the percentage
                    ' below.
                    PrixUnitLoc = GetItemPrice(ArticleLoc, CardCode, 0, Date.MinValue)
                    oRecordSetItem.DoQuery("SELECT Price FROM ITM1 WHERE ItemCode='" & StrClean(ArticleLoc) & "' AND PriceList=" & NumPL.ToString)
                    If oRecordSetItem.EoF Then
                        Price = PrixUnitLoc
                    Else
                        Price = oRecordSetItem.Fields.Item(0).Value
                    End If
                    oRecordSetItem.DoQuery("SELECT Price FROM OSPP WHERE CardCode='" & StrClean(CardCode) & "' AND ItemCode='" & StrClean(ArticleLoc) & "' AND Discount=0")
                    If Not oRecordSetItem.EoF Then
                        Price = oRecordSetItem.Fields.Item(0).Value
                    End If
                    oMatrix.Columns.Item("PrixLoc").Cells.Item(oMatrix.RowCount).Specific.value = SBOStr(Price)
                    ' The percentage is how far GetItemPrice's value lies below the chosen price,
                    ' e.g. Price 100 and PrixUnitLoc 80 give (100-80)*100/100 = 20. A zero Price
                    ' gives 0 to avoid dividing by zero.
                    oMatrix.Columns.Item("RemiseLoc").Cells.Item(oMatrix.RowCount).Specific.value = SBOStr(If(Price = 0, 0.0, (Price - PrixUnitLoc) * 100 / Price))
                Else
                    ' A row with no article gets zero price and zero percentage instead of a
                    ' lookup.
                    oMatrix.Columns.Item("PrixLoc").Cells.Item(oMatrix.RowCount).Specific.value = "0"
                    oMatrix.Columns.Item("RemiseLoc").Cells.Item(oMatrix.RowCount).Specific.value = "0"
                End If
                ArticleEnt = oRecordSet.Fields.Item("U_IXVINOR_ArtEnt").Value.ToString
                oMatrix.Columns.Item("ArticleEnt").Cells.Item(oMatrix.RowCount).Specific.value = ArticleEnt
                ' Same three-step price choice and percentage as for ArticleLoc, using
                ' PrixUnitEnt.
                If Not ArticleEnt = "" Then
                    PrixUnitEnt = GetItemPrice(ArticleEnt, CardCode, 0, Date.MinValue)
                    oRecordSetItem.DoQuery("SELECT Price FROM ITM1 WHERE ItemCode='" & StrClean(ArticleEnt) & "' AND PriceList=" & NumPL.ToString)
                    If oRecordSetItem.EoF Then
                        Price = PrixUnitEnt
                    Else
                        Price = oRecordSetItem.Fields.Item(0).Value
                    End If
                    oRecordSetItem.DoQuery("SELECT Price FROM OSPP WHERE CardCode='" & StrClean(CardCode) & "' AND ItemCode='" & StrClean(ArticleEnt) & "' AND Discount=0")
                    If Not oRecordSetItem.EoF Then
                        Price = oRecordSetItem.Fields.Item(0).Value
                    End If
                    oMatrix.Columns.Item("PrixEnt").Cells.Item(oMatrix.RowCount).Specific.value = SBOStr(Price)
                    oMatrix.Columns.Item("RemiseEnt").Cells.Item(oMatrix.RowCount).Specific.value = SBOStr(If(Price = 0, 0.0, (Price - PrixUnitEnt) * 100 / Price))
                Else
                    oMatrix.Columns.Item("PrixEnt").Cells.Item(oMatrix.RowCount).Specific.value = "0"
                    oMatrix.Columns.Item("RemiseEnt").Cells.Item(oMatrix.RowCount).Specific.value = "0"
                End If
                ArticleRac = oRecordSet.Fields.Item("U_IXVINOR_ArtRac").Value.ToString
                oMatrix.Columns.Item("ArticleRac").Cells.Item(oMatrix.RowCount).Specific.value = ArticleRac
                ' Same three-step price choice and percentage again, using PrixUnitRac.
                If Not ArticleRac = "" Then
                    PrixUnitRac = GetItemPrice(ArticleRac, CardCode, 0, Date.MinValue)
                    oRecordSetItem.DoQuery("SELECT Price FROM ITM1 WHERE ItemCode='" & StrClean(ArticleRac) & "' AND PriceList=" & NumPL.ToString)
                    If oRecordSetItem.EoF Then
                        Price = PrixUnitRac
                    Else
                        Price = oRecordSetItem.Fields.Item(0).Value
                    End If
                    oRecordSetItem.DoQuery("SELECT Price FROM OSPP WHERE CardCode='" & StrClean(CardCode) & "' AND ItemCode='" & StrClean(ArticleRac) & "' AND Discount=0")
                    If Not oRecordSetItem.EoF Then
                        Price = oRecordSetItem.Fields.Item(0).Value
                    End If
                    oMatrix.Columns.Item("PrixRac").Cells.Item(oMatrix.RowCount).Specific.value = SBOStr(Price)
                    oMatrix.Columns.Item("RemiseRac").Cells.Item(oMatrix.RowCount).Specific.value = SBOStr(If(Price = 0, 0.0, (Price - PrixUnitRac) * 100 / Price))
                Else
                    oMatrix.Columns.Item("PrixRac").Cells.Item(oMatrix.RowCount).Specific.value = "0"
                    oMatrix.Columns.Item("RemiseRac").Cells.Item(oMatrix.RowCount).Specific.value = "0"
                End If
                ' The row is added only after MoveNext confirms another record, so RowCount always
                ' points at the row being filled.
                oRecordSet.MoveNext()
                If Not oRecordSet.EoF Then oMatrix.AddRow()
            End While

        Catch ex As Exception
            ' The exception is not rethrown; the message and stack trace go to the status bar and
            ' the method returns.
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_LoadTab3 : " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
End Module
