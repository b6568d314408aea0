' Fills the quote tab of the service wizard from the customer whose code is in tCardCode and the
' equipment IDs in frmAssistantMiseEnService_colListeFE. It first loads the combos for
' salesperson, delivery address, payment methods and payment terms, and preselects the customer's
' values or the defaults from the params table. It then builds one matrix row per matching
' equipment record, with rental, delivery or maintenance, and "Rac" articles, each priced from the
' customer's price list with any special price taking precedence. Finally it hands the net columns
' to the totals routines. The module flag frmAssistantMiseEnService_DevisPreRempli makes the fill
' run once until something else clears it.
#Region "Imports"

Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary
Imports LorriNo
Imports ObsaTix
Imports SAPbouiCOM
#End Region

Partial Module frmAssistantMiseEnService

    Sub frmAssistantMiseEnService_LoadTab4(ByVal pFormUID As String)
        Dim oItems As SAPbouiCOM.Items
        Dim oCombo, oComboClient, oComboADRLiv As SAPbouiCOM.ComboBox
        Dim oComboCPM1, oComboCPM2, oComboMPM1, oComboMPM2 As SAPbouiCOM.ComboBox
        Dim oRS, oRS2 As SAPbobsCOM.Recordset
        Dim sCardCode, sItemCode, sWhere As String
        Dim dFrais, dPrix As Double
        Dim iListeTarif As Integer

        Dim oMatrix As SAPbouiCOM.Matrix

        Dim iCode As Integer

        Try
            oItems = SBOforms.Item(pFormUID).Items

            oCombo = oItems.Item("cMarche").Specific
            oComboClient = oItems.Item("cCommercia").Specific
            oComboADRLiv = oItems.Item("cAdrLiv").Specific
            oComboMPM1 = oItems.Item("cCdtPay").Specific
            oComboCPM1 = oItems.Item("cModPay").Specific
            oComboMPM2 = oItems.Item("cCdtPay2").Specific
            oComboCPM2 = oItems.Item("cModPay2").Specific
            oMatrix = oItems.Item("mDevis").Specific

            ' oRS drives the equipment loop while oRS2 serves the per-article price lookups, so
            ' these queries never move the outer cursor.
            oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRS2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' Stays -1 when the customer row is missing, so the ITM1 lookups find no list price
            ' and fall back to the computed price.
            iListeTarif = -1

            ' Already filled: returning here keeps user edits in the combos and matrix from being
            ' overwritten when the tab is reloaded.
            If frmAssistantMiseEnService_DevisPreRempli = True Then
                Exit Sub
            End If

            ' The flag is set before any work, so if a step fails below, later calls still return
            ' at the guard above without refilling.
            frmAssistantMiseEnService_DevisPreRempli = True

            sCardCode = oItems.Item("tCardCode").Specific.Value.ToString
            SBOTools.ClearComboBox(oComboClient)
            ' Locked salespeople are left out, so a customer whose salesperson is locked gets no
            ' selection in the next step.
            oRS.DoQuery("SELECT SlpCode, SlpName FROM OSLP WHERE Locked<>'Y' ORDER BY SlpName")
            Do While oRS.EoF = False
                oComboClient.ValidValues.Add(oRS.Fields.Item("SlpCode").Value.ToString, oRS.Fields.Item("SlpName").Value.ToString)
                oRS.MoveNext()
            Loop

            ' Only for a delivery-note source: the market combo takes the U_Marche of that
            ' document, and a failed select leaves the combo unselected.
            If frmAssistantMiseEnService_TypeDocSource = "L" Then
                Try
                    oCombo.SelectExclusive(SBOTools.GetSelect("Select U_Marche from ODLN where DocEntry = '" & StrClean(frmAssistantMiseEnService_Key) & "'"), BoSearchKey.psk_ByValue)
                Catch ex As Exception

                End Try
            End If

            oRS.DoQuery("SELECT SlpCode, OCRD.GroupCode, OCRG.GroupName FROM OCRD LEFT JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode WHERE CardCode='" & StrClean(sCardCode) & "'")
            If oRS.EoF = False Then
                Try

                    ' Selection failures are swallowed, so one bad value leaves the combo empty
                    ' without stopping the load.
                    oComboClient.Select(oRS.Fields.Item("SlpCode").Value.ToString, BoSearchKey.psk_ByValue)
                    Dim blnValue As Boolean
                    ' The second payment term and method combos and their label are shown only
                    ' when the customer's group name starts with "8 -", and are hidden otherwise.
                    blnValue = oRS.Fields.Item("GroupName").Value.ToString.StartsWith("8 -")
                    oItems.Item("lCliIntr").Visible = blnValue
                    oItems.Item("cCdtPay2").Visible = blnValue
                    oItems.Item("cModPay2").Visible = blnValue
                Catch ex As Exception

                End Try
            End If

            SBOTools.ClearComboBox(oComboADRLiv)
            ' Only addresses of type 'S' are listed, and each address name is used as both value
            ' and description.
            oRS.DoQuery("SELECT Address FROM CRD1 WHERE AdresType='S' AND CardCode='" & StrClean(sCardCode) & "' ORDER BY Address")
            Do While oRS.EoF = False
                oComboADRLiv.ValidValues.Add(oRS.Fields.Item("Address").Value.ToString, oRS.Fields.Item("Address").Value.ToString)
                oRS.MoveNext()
            Loop
            oRS.DoQuery("SELECT ShipToDef, ListNum FROM OCRD WHERE CardCode='" & StrClean(sCardCode) & "'")
            If oRS.EoF = False Then
                ' The customer's price list number is kept for the ITM1 lookups in the matrix
                ' loop.
                iListeTarif = CInt(GetStr(oRS.Fields.Item("ListNum").Value, False))
                Try
                    ' Preselects the customer's default ship-to, which must be one of the
                    ' addresses just loaded.
                    oComboADRLiv.Select(oRS.Fields.Item("ShipToDef").Value.ToString, BoSearchKey.psk_ByValue)
                Catch ex As Exception

                End Try
            End If


            SBOTools.ClearComboBox(oComboCPM1)
            ' Only methods of type 'I' linked to this customer are listed, and the same pairs also
            ' go into the second method combo.
            oRS.DoQuery("Select PymCode, Descript from CRD2 Inner Join OPYM on Crd2.PymCode=OPYM.PayMethCod where CardCode='" & StrClean(sCardCode) & "' and Type='I' order by Descript")
            Do While oRS.EoF = False
                oComboCPM1.ValidValues.Add(oRS.Fields.Item("PymCode").Value.ToString, oRS.Fields.Item("Descript").Value.ToString)
                oComboCPM2.ValidValues.Add(oRS.Fields.Item("PymCode").Value.ToString, oRS.Fields.Item("Descript").Value.ToString)
                oRS.MoveNext()
            Loop


            ' The UNION puts the customer's own method (order 0, kept only when not empty) ahead
            ' of the params default (order 1), so the first row holds the customer value if there
            ' is one and the default otherwise. Column 1 is the method code.
            oRS.DoQuery("SELECT 0 as Ordre, U_IXVINOR_CntModPay FROM OCRD WHERE CardCode='" & StrClean(sCardCode) & "' AND ISNULL(U_IXVINOR_CntModPay,'')<>'' UNION ALL SELECT 1 AS Ordre, U_DfModPay FROM [@IXVINOR_LocaOne_Params] ORDER BY Ordre ")
            If oRS.EoF = False Then
                Try

                    oComboCPM1.Select(oRS.Fields.Item(1).Value.ToString, BoSearchKey.psk_ByValue)
                Catch ex As Exception

                End Try
            End If


            SBOTools.ClearComboBox(oComboMPM1)
            ' Only payment terms whose name begins with "Cl" are offered, in both term combos.
            oRS.DoQuery("Select GroupNum, PymntGroup from OCTG WHERE PymntGroup LIKE 'Cl%' order by PymntGroup")
            Do While oRS.EoF = False
                oComboMPM1.ValidValues.Add(oRS.Fields.Item("GroupNum").Value.ToString, oRS.Fields.Item("PymntGroup").Value.ToString)
                oComboMPM2.ValidValues.Add(oRS.Fields.Item("GroupNum").Value.ToString, oRS.Fields.Item("PymntGroup").Value.ToString)
                oRS.MoveNext()
            Loop

            ' Same precedence as for the payment method: the customer's term if set, else
            ' U_DfCdtPay from the params table.
            oRS.DoQuery("SELECT 0, U_IXVINOR_CntCdtPay FROM OCRD WHERE CardCode='" & StrClean(sCardCode) & "' and isnull(U_IXVINOR_CntCdtPay,'')<>'' union all select 1, U_DfCdtPay from [@IXVINOR_LocaOne_Params] order by 1 ")
            If oRS.EoF = False Then
                Try

                    oComboMPM1.Select(oRS.Fields.Item(1).Value.ToString, BoSearchKey.psk_ByValue)
                Catch ex As Exception

                End Try
            End If

            ' For this form type the rental and "Rac" columns are hidden, but the loop below still
            ' writes into them.
            If SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssMESE" Then 'Seulement pour les contrats de maintenance
                oMatrix.Columns.Item("ArticleLoc").Visible = False
                oMatrix.Columns.Item("DesArtLoc").Visible = False
                oMatrix.Columns.Item("PrixLoc").Visible = False
                oMatrix.Columns.Item("RemiseLoc").Visible = False
                oMatrix.Columns.Item("PrixNetLoc").Visible = False
                'Contrat de maintenance seulement donc pas de SAV
                oMatrix.Columns.Item("OptionRac").Visible = False
                oMatrix.Columns.Item("ArticleRac").Visible = False
                oMatrix.Columns.Item("PrixRac").Visible = False
                oMatrix.Columns.Item("RemiseRac").Visible = False
                oMatrix.Columns.Item("PrixNetRac").Visible = False
            End If

            oMatrix.Clear()

            ' Only equipment whose item group name starts with A, IMO or OCC is kept, and each row
            ' brings the three linked article codes read below.
            sWhere = "SELECT OITM.ItemCode, InternalSN, U_IXVINOR_ArtLoc, U_IXVINOR_ArtEnt, U_IXVINOR_ArtRac, U_IXVINOR_ArtMaint FROM OINS " & _
                     "INNER JOIN OITM ON OITM.ItemCode=OINS.ItemCode " & _
                     "INNER JOIN OITB ON OITB.ItmsGrpCod=OITM.ItmsGrpCod " & _
                     "WHERE InsID IN ("
            For Each iCode In frmAssistantMiseEnService_colListeFE
                sWhere &= iCode.ToString & ", "
            Next
            ' Drops the trailing ", " left by the loop, e.g. "IN (12, 15, " becomes "IN (12, 15)".
            sWhere = Left(sWhere, sWhere.Length - 2) & ")"
            sWhere &= " AND (OITB.ItmsGrpNam LIKE 'A%' OR OITB.ItmsGrpNam LIKE 'IMO%' OR OITB.ItmsGrpNam LIKE 'OCC%')"

            oRS.DoQuery(sWhere)

            ' One row is added before the loop and another only while records remain, so the
            ' matrix holds exactly one row per record, or a single empty row when nothing matches.
            oMatrix.AddRow()

            Do While Not oRS.EoF
                ' Every cell write targets RowCount, the row just added.
                oMatrix.Columns.Item("Machine").Cells.Item(oMatrix.RowCount).Specific.value = oRS.Fields.Item("ItemCode").Value.ToString
                oMatrix.Columns.Item("NumSerie").Cells.Item(oMatrix.RowCount).Specific.value = oRS.Fields.Item("InternalSN").Value.ToString

                sItemCode = oRS.Fields.Item("U_IXVINOR_ArtLoc").Value.ToString
                oMatrix.Columns.Item("ArticleLoc").Cells.Item(oMatrix.RowCount).Specific.value = sItemCode
                If sItemCode <> "" Then
                    ' dFrais is the price returned by GetItemPrice and serves as the net
                    ' reference. dPrix starts from the customer's price list, falls back to dFrais
                    ' when the item has no entry there, and is replaced by a special price with
                    ' Discount=0 when one exists.
                    dFrais = SBOTools.GetItemPrice(sItemCode, sCardCode, 0, Date.MinValue)
                    oRS2.DoQuery("SELECT Price FROM ITM1 WHERE ItemCode='" & StrClean(sItemCode) & "' AND PriceList=" & iListeTarif.ToString)
                    If oRS2.EoF = True Then
                        dPrix = dFrais
                    Else
                        dPrix = oRS2.Fields.Item(0).Value
                    End If
                    oRS2.DoQuery("SELECT Price FROM OSPP WHERE CardCode='" & StrClean(sCardCode) & "' AND ItemCode='" & StrClean(sItemCode) & "' AND Discount=0")
                    If Not oRS2.EoF Then
                        dPrix = oRS2.Fields.Item(0).Value
                    End If
                    oMatrix.Columns.Item("PrixLoc").Cells.Item(oMatrix.RowCount).Specific.value = SBOTools.SBOStr(dPrix)
                    ' The discount is the share of the list price that the reference price leaves
                    ' off, e.g. dPrix 100 and dFrais 80 give (100-80)*100/100 = 20. A zero price
                    ' gives 0 instead of dividing by zero.
                    oMatrix.Columns.Item("RemiseLoc").Cells.Item(oMatrix.RowCount).Specific.value = SBOTools.SBOStr(If(dPrix = 0, 0.0, ((dPrix - dFrais) * 100) / dPrix))
                    oMatrix.Columns.Item("DesArtLoc").Cells.Item(oMatrix.RowCount).Specific.Value = SBOTools.GetSelect("SELECT ItemName FROM OITM WHERE ItemCode='" & StrClean(sItemCode) & "'")
                Else
                    ' No rental article: the price and discount are set to zero and the
                    ' description is cleared so the totals still read numbers.
                    oMatrix.Columns.Item("PrixLoc").Cells.Item(oMatrix.RowCount).Specific.value = "0"
                    oMatrix.Columns.Item("RemiseLoc").Cells.Item(oMatrix.RowCount).Specific.value = "0"
                    oMatrix.Columns.Item("DesArtLoc").Cells.Item(oMatrix.RowCount).Specific.Value = ""
                End If


                ' For this form type the second article comes from the maintenance field in place
                ' of the delivery field, and it is priced the same way.
                If SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssMESE" Then 'Utilise OCC
                    sItemCode = oRS.Fields.Item("U_IXVINOR_ArtMaint").Value.ToString 'Remplace l'article de livraison
                Else
                    sItemCode = oRS.Fields.Item("U_IXVINOR_ArtEnt").Value.ToString
                End If

                oMatrix.Columns.Item("ArticleEnt").Cells.Item(oMatrix.RowCount).Specific.value = sItemCode
                If sItemCode <> "" Then
                    dFrais = SBOTools.GetItemPrice(sItemCode, sCardCode, 0, Date.MinValue)
                    oRS2.DoQuery("SELECT Price FROM ITM1 WHERE ItemCode='" & StrClean(sItemCode) & "' AND PriceList=" & iListeTarif.ToString)
                    If oRS2.EoF = True Then
                        dPrix = dFrais
                    Else
                        dPrix = oRS2.Fields.Item(0).Value
                    End If
                    oRS2.DoQuery("SELECT Price FROM OSPP WHERE CardCode='" & StrClean(sCardCode) & "' AND ItemCode='" & StrClean(sItemCode) & "' AND Discount=0")
                    If Not oRS2.EoF Then
                        dPrix = oRS2.Fields.Item(0).Value
                    End If
                    oMatrix.Columns.Item("PrixEnt").Cells.Item(oMatrix.RowCount).Specific.value = SBOTools.SBOStr(dPrix)
                    oMatrix.Columns.Item("RemiseEnt").Cells.Item(oMatrix.RowCount).Specific.value = SBOTools.SBOStr(If(dPrix = 0, 0.0, ((dPrix - dFrais) * 100) / dPrix))
                    oMatrix.Columns.Item("DesArtEnt").Cells.Item(oMatrix.RowCount).Specific.Value = SBOTools.GetSelect("SELECT ItemName FROM OITM WHERE ItemCode='" & StrClean(sItemCode) & "'")
                Else
                    oMatrix.Columns.Item("PrixEnt").Cells.Item(oMatrix.RowCount).Specific.value = "0"
                    oMatrix.Columns.Item("RemiseEnt").Cells.Item(oMatrix.RowCount).Specific.value = "0"
                    oMatrix.Columns.Item("DesArtEnt").Cells.Item(oMatrix.RowCount).Specific.Value = ""
                End If

                ' The "Rac" article is priced like the other two but has no description column.
                sItemCode = oRS.Fields.Item("U_IXVINOR_ArtRac").Value.ToString
                oMatrix.Columns.Item("ArticleRac").Cells.Item(oMatrix.RowCount).Specific.value = sItemCode
                If sItemCode <> "" Then
                    dFrais = SBOTools.GetItemPrice(sItemCode, sCardCode, 0, Date.MinValue)
                    oRS2.DoQuery("SELECT Price FROM ITM1 WHERE ItemCode='" & StrClean(sItemCode) & "' AND PriceList=" & iListeTarif.ToString)
                    If oRS2.EoF = True Then
                        dPrix = dFrais
                    Else
                        dPrix = oRS2.Fields.Item(0).Value
                    End If
                    oRS2.DoQuery("SELECT Price FROM OSPP WHERE CardCode='" & StrClean(sCardCode) & "' AND ItemCode='" & StrClean(sItemCode) & "' AND Discount=0")
                    If Not oRS2.EoF Then
                        dPrix = oRS2.Fields.Item(0).Value
                    End If
                    oMatrix.Columns.Item("PrixRac").Cells.Item(oMatrix.RowCount).Specific.value = SBOTools.SBOStr(dPrix)
                    oMatrix.Columns.Item("RemiseRac").Cells.Item(oMatrix.RowCount).Specific.value = SBOTools.SBOStr(If(dPrix = 0, 0.0, ((dPrix - dFrais) * 100) / dPrix))
                Else
                    oMatrix.Columns.Item("PrixRac").Cells.Item(oMatrix.RowCount).Specific.value = "0"
                    oMatrix.Columns.Item("RemiseRac").Cells.Item(oMatrix.RowCount).Specific.value = "0"
                End If

                oRS.MoveNext()

                ' Advancing before AddRow keeps the extra empty row from appearing after the last
                ' record.
                If oRS.EoF = False Then oMatrix.AddRow()
            Loop

            ' Each net-price column is passed with its total text field. The document total is
            ' recomputed last, after the three partial totals have been set.
            frmAssistantMiseEnService_DoSum(DirectCast(oItems.Item("mDevis").Specific(), SAPbouiCOM.Matrix).Columns.Item("PrixNetLoc"), oItems.Item("tTotalLoc").Specific())
            frmAssistantMiseEnService_DoSum(DirectCast(oItems.Item("mDevis").Specific(), SAPbouiCOM.Matrix).Columns.Item("PrixNetEnt"), oItems.Item("tTotalEnt").Specific())
            frmAssistantMiseEnService_DoSum(DirectCast(oItems.Item("mDevis").Specific(), SAPbouiCOM.Matrix).Columns.Item("PrixNetRac"), oItems.Item("tTotalRA").Specific())

            frmAssistantMiseEnService_CalcTotalDoc(oItems)

        Catch ex As Exception

            ' Releases any freeze on the form so it redraws after a failure, then reports the
            ' message and stack trace in the status bar.
            SBOforms.Item(pFormUID).Freeze(False)

            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_LoadTab3 : " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, True)

        End Try

    End Sub

End Module
