' Builds an SAP Business One sales quotation from the form's header fields and its "mDevis"
' matrix, then adds it through the DI API. Header values come from the form's edit fields and
' combo boxes. Some destination fields are copied from the customer's OCRD record, and the
' numbering series comes from row "1" of the IXVINOR_LocaOne_Params user table. The lines start
' with a title line and a site line, then one block per matrix row. On success the new document's
' DocEntry, DocNum and PeyMethod are kept in module-level variables; failures show a status bar
' message and return False.
Imports LorriNo
Imports ObsaTix
Imports LorriNo.SBOTools
Imports ObsaTix.Objets

Partial Module frmAssistantMiseEnService


    '-------------------------------------------------
#Region "Génère un Devis Modele"
    ''' <summary>
    ''' Returns True only when oDevis.Add returns 0. Any exception, such as a combo with no
    ''' selection or a non-numeric frequency, is caught at the bottom and gives False.
    ''' </summary>
    Public Function frmAssistantMiseEnService_GenereDevisModele(ByVal pFormUID As String) As Boolean
        Try
            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
            Dim Items As SAPbouiCOM.Items = oForm.Items
            Dim oDevis As SAPbobsCOM.Documents = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)

#Region "Info Lignes factures client"
            Dim mDevis As SAPbouiCOM.Matrix = Items.Item("mDevis").Specific
            Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Frequence is the quantity of every priced line and the multiplier of any overridden
            ' line total. CInt throws on an empty or non-numeric entry, which ends in the Catch.
            Dim Frequence As Integer = CInt(Items.Item("tFrequQte").Specific.Value)
            Dim vendeur As String = SBOTools.GetValComboBox(pFormUID, "cCommercia")
#End Region

            Dim NomDevis As String = ""
            ' The selected contract template's description becomes the title line. If no OCTT row
            ' matches, NomDevis stays empty and the title line has an empty description.
            oRecordSet.DoQuery("SELECT Descriptio FROM OCTT WHERE TmpltName='" & StrClean(SBOTools.GetValComboBox(pFormUID, "cModeleCon")) & "'")
            If Not oRecordSet.EoF Then
                NomDevis = oRecordSet.Fields.Item("Descriptio").Value.ToString
            End If

#Region "Info Lignes Article"
            ' GetByKey loads row "1" into the user table object, so it must run before the
            ' UserFields reads below, which return that row's values.
            SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").GetByKey("1")
            ' Form type IXVINOR_FAssMESE uses the U_SoucheE series; IXVINOR_FAssMES and any other
            ' type use U_Souche.
            Select Case SBOforms.Item(pFormUID).TypeEx
                Case "IXVINOR_FAssMES"
                    oDevis.Series = SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_Souche").Value.ToString
                Case "IXVINOR_FAssMESE"
                    oDevis.Series = SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_SoucheE").Value.ToString
                Case Else
                    oDevis.Series = SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_Souche").Value.ToString
            End Select


#Region "Entete Devis"

            oDevis.CardCode = Items.Item("tCardCode").Specific.Value
            ' Selected is Nothing when no entry is chosen, and reading .Value then throws. Here,
            ' unlike cModPay2 and cCdtPay2 below, there is no guard.
            oDevis.ShipToCode = CType(Items.Item("cAdrLiv").Specific, SAPbouiCOM.ComboBox).Selected.Value
            oDevis.SalesPersonCode = vendeur
            oDevis.NumAtCard = Items.Item("tNumAtCard").Specific.Value

            oDevis.PaymentMethod = CType(Items.Item("cModPay").Specific, SAPbouiCOM.ComboBox).Selected.Value

            oDevis.PaymentGroupCode = CType(Items.Item("cCdtPay").Specific, SAPbouiCOM.ComboBox).Selected.Value

            If CType(Items.Item("cModPay2").Specific, SAPbouiCOM.ComboBox).Selected IsNot Nothing Then
                oDevis.UserFields.Fields.Item("U_IXVINOR_PCLI_DST").Value = CType(Items.Item("cModPay2").Specific, SAPbouiCOM.ComboBox).Selected.Value
            End If

            If CType(Items.Item("cCdtPay2").Specific, SAPbouiCOM.ComboBox).Selected IsNot Nothing Then
                ' This field takes the selected entry's Description, while U_IXVINOR_PCLI_DST
                ' above takes its Value.
                oDevis.UserFields.Fields.Item("U_IXVINOR_CCLI_DST").Value = CType(Items.Item("cCdtPay2").Specific, SAPbouiCOM.ComboBox).Selected.Description
            End If

            ' Each destination field is a separate OCRD lookup on the customer code just assigned,
            ' so CardCode must be set before these lines.
            oDevis.UserFields.Fields.Item("U_IXVINOR_BDD_DST").Value = SBOTools.GetSelect("SELECT U_IXVINOR_BDD_DST FROM OCRD WHERE CardCode='" & StrClean(oDevis.CardCode) & "'")
            oDevis.UserFields.Fields.Item("U_IXVINOR_CLI_DST").Value = SBOTools.GetSelect("SELECT U_IXVINOR_CLI_DST FROM OCRD WHERE CardCode='" & StrClean(oDevis.CardCode) & "'")
            oDevis.UserFields.Fields.Item("U_IXVINOR_FOU_DST").Value = SBOTools.GetSelect("SELECT U_IXVINOR_FOU_DST FROM OCRD WHERE CardCode='" & StrClean(oDevis.CardCode) & "'")

            ' The export flag is only set when the customer has a non-empty U_IXVINOR_BDD_DST.
            ' Otherwise it keeps its default.
            If SBOTools.GetSelect("SELECT U_IXVINOR_BDD_DST FROM OCRD WHERE CardCode='" & StrClean(oDevis.CardCode) & "'") <> "" Then
                oDevis.UserFields.Fields.Item("U_IXVINOR_Export").Value = "Y"
            End If
            ' Left caps the memo at 50 characters, prefix included.
            oDevis.JournalMemo = Left("Fac - " + Items.Item("lCardName").Specific.Value, 50)
            oDevis.UserFields.Fields.Item("U_DEP_LIV").Value = CType(Items.Item("tDepLiv").Specific, SAPbouiCOM.EditText).Value

            ' U_MARCHE is written only when a market is selected, so an empty selection leaves the
            ' field's default untouched.
            If SBOTools.GetValComboBox(pFormUID, "cMarche") <> "" Then
                oDevis.UserFields.Fields.Item("U_MARCHE").Value = SBOTools.GetValComboBox(pFormUID, "cMarche")
            End If


            ' The matrix and its nine price, discount and net-price columns are stored in
            ' module-level variables rather than locals, and the loop below reads prices through
            ' them.
            frmAssistantMiseEnService_mDevis = Items.Item("mDevis").Specific
            frmAssistantMiseEnService_DevisModel_ColPrixLoc = frmAssistantMiseEnService_mDevis.Columns.Item("PrixLoc")
            frmAssistantMiseEnService_DevisModel_ColRemiseLoc = frmAssistantMiseEnService_mDevis.Columns.Item("RemiseLoc")
            frmAssistantMiseEnService_DevisModel_ColPrixNetLoc = frmAssistantMiseEnService_mDevis.Columns.Item("PrixNetLoc")
            frmAssistantMiseEnService_DevisModel_ColPrixEnt = frmAssistantMiseEnService_mDevis.Columns.Item("PrixEnt")
            frmAssistantMiseEnService_DevisModel_ColRemiseEnt = frmAssistantMiseEnService_mDevis.Columns.Item("RemiseEnt")
            frmAssistantMiseEnService_DevisModel_ColPrixNetEnt = frmAssistantMiseEnService_mDevis.Columns.Item("PrixNetEnt")
            frmAssistantMiseEnService_DevisModel_ColPrixRac = frmAssistantMiseEnService_mDevis.Columns.Item("PrixRac")
            frmAssistantMiseEnService_DevisModel_ColRemiseRac = frmAssistantMiseEnService_mDevis.Columns.Item("RemiseRac")
            frmAssistantMiseEnService_DevisModel_ColPrixNetRac = frmAssistantMiseEnService_mDevis.Columns.Item("PrixNetRac")
#End Region

            Dim i As Integer = 1

            ' The Lines object starts on one current empty line, and each .Add() appends a new
            ' line and makes it current. For a FAssMES form with two rows, where only row 2 has
            ' OptionRac checked, this gives 2 header lines + 3 for row 1 + 4 for row 2 = 9 lines.
            With oDevis.Lines
                .ItemCode = "-"
                .ItemDescription = NomDevis.ToUpper
                .SalesPersonCode = vendeur
                .Add()
                .ItemCode = "-"
                .ItemDescription = "SITE : " & Items.Item("tNom").Specific.value.ToString.ToUpper
                .SalesPersonCode = vendeur
                .Add()
                ' Matrix rows are numbered from 1, and zero rows leave only the two header lines.
                Do While i <= mDevis.RowCount

                    .ItemCode = "-"
                    ' The machine line is descriptive only (item "-"). If the machine code isn't
                    ' found in OITM, its description is left unset.
                    oRecordSet.DoQuery("SELECT ItemName FROM OITM WHERE ItemCode='" & StrClean(mDevis.Columns.Item("Machine").Cells.Item(i).Specific.Value.ToString) & "'")
                    If Not oRecordSet.EoF Then
                        .ItemDescription = oRecordSet.Fields.Item("ItemName").Value.ToString & " N° " & mDevis.Columns.Item("NumSerie").Cells.Item(i).Specific.Value.ToString
                    End If
                    .SalesPersonCode = vendeur
                    .Add()

                    ' The rental line is added only for the IXVINOR_FAssMES form type.
                    If oForm.TypeEx = "IXVINOR_FAssMES" Then


                        ' Loc
                        .ItemCode = mDevis.Columns.Item("ArticleLoc").Cells.Item(i).Specific.Value.ToString
                        .UnitPrice = SBOVal(frmAssistantMiseEnService_DevisModel_ColPrixLoc.Cells.Item(i).Specific.Value.ToString)
                        ' When the discount is 0, only UnitPrice and Quantity are given and the
                        ' line total is left to the document. Otherwise LineTotal is forced to the
                        ' net price times Frequence, for example net 40 with frequency 3 gives
                        ' 120.
                        If SBOVal(CType(frmAssistantMiseEnService_DevisModel_ColRemiseLoc.Cells.Item(i).Specific, SAPbouiCOM.EditText).Value) <> 0 Then
                            .DiscountPercent = SBOVal(frmAssistantMiseEnService_DevisModel_ColRemiseLoc.Cells.Item(i).Specific.Value.ToString)
                            .LineTotal = SBOVal(frmAssistantMiseEnService_DevisModel_ColPrixNetLoc.Cells.Item(i).Specific.Value.ToString) * Frequence
                        End If
                        .UserFields.Fields.Item("U_IXVINOR_SERIAL").Value = mDevis.Columns.Item("NumSerie").Cells.Item(i).Specific.Value.ToString

                        .Quantity = Frequence

                        .SalesPersonCode = vendeur
                        .Add()
                    End If

                    ' Ent

                    .ItemCode = mDevis.Columns.Item("ArticleEnt").Cells.Item(i).Specific.Value.ToString
                    ' The maintenance line is always filled but not added here. Either the Rac
                    ' branch or the check at the bottom of the loop commits it.
                    .UnitPrice = SBOVal(frmAssistantMiseEnService_DevisModel_ColPrixEnt.Cells.Item(i).Specific.Value.ToString)
                    If SBOVal(CType(frmAssistantMiseEnService_DevisModel_ColRemiseEnt.Cells.Item(i).Specific, SAPbouiCOM.EditText).Value) <> 0 Then
                        .DiscountPercent = SBOVal(frmAssistantMiseEnService_DevisModel_ColRemiseEnt.Cells.Item(i).Specific.Value.ToString)
                        .LineTotal = SBOVal(frmAssistantMiseEnService_DevisModel_ColPrixNetEnt.Cells.Item(i).Specific.Value.ToString) * Frequence
                    End If
                    .UserFields.Fields.Item("U_IXVINOR_SERIAL").Value = mDevis.Columns.Item("NumSerie").Cells.Item(i).Specific.Value.ToString

                    .Quantity = Frequence

                    .SalesPersonCode = vendeur

                    If oForm.TypeEx = "IXVINOR_FAssMES" Then
                        If (CType(mDevis.Columns.Item("OptionRac").Cells.Item(i).Specific, SAPbouiCOM.CheckBox).Checked) = True Then

                            ' This Add commits the maintenance line before the same current line
                            ' is reused for the Rac values.
                            .Add()

                            '---------------
                            ' Rac
                            .ItemCode = mDevis.Columns.Item("ArticleRac").Cells.Item(i).Specific.Value.ToString
                            .UnitPrice = SBOVal(frmAssistantMiseEnService_DevisModel_ColPrixRac.Cells.Item(i).Specific.Value.ToString)
                            ' The same discount rule as for the rental line applies: LineTotal is
                            ' overridden only for a non-zero discount.
                            If SBOVal(CType(frmAssistantMiseEnService_DevisModel_ColRemiseRac.Cells.Item(i).Specific, SAPbouiCOM.EditText).Value) <> 0 Then
                                .DiscountPercent = SBOVal(frmAssistantMiseEnService_DevisModel_ColRemiseRac.Cells.Item(i).Specific.Value.ToString)
                                .LineTotal = SBOVal(frmAssistantMiseEnService_DevisModel_ColPrixNetRac.Cells.Item(i).Specific.Value.ToString) * Frequence
                            End If
                            .UserFields.Fields.Item("U_IXVINOR_SERIAL").Value = mDevis.Columns.Item("NumSerie").Cells.Item(i).Specific.Value.ToString

                            .Quantity = Frequence

                            .SalesPersonCode = vendeur
                        End If
                    End If
                    ' Skipping Add after the last row keeps a trailing empty line off the
                    ' document. The last filled line is sent as it stands by oDevis.Add.
                    If i < mDevis.RowCount Then .Add()
                    i = i + 1
                Loop


            End With
#End Region


            ' The DI API returns 0 on success and an error code otherwise.
            Dim retCode As Integer = oDevis.Add

            If retCode = 0 Then
                ' GetNewObjectKey returns the key of the object just added as a string, which is
                ' the quotation's DocEntry here.
                frmAssistantMiseEnService_DevisModele_DocEntry = CInt(SBOcomp.GetNewObjectKey)
                ' Reads back the document number and payment method that were stored on the new
                ' quotation. The fields are read without an EoF check.
                oRecordSet.DoQuery("SELECT DocNum, PeyMethod FROM OQUT WHERE DocEntry=" & frmAssistantMiseEnService_DevisModele_DocEntry.ToString)
                frmAssistantMiseEnService_DevisModele_DocNum = oRecordSet.Fields.Item("DocNum").Value
                frmAssistantMiseEnService_DevisModele_PeyMethod = oRecordSet.Fields.Item("PeyMethod").Value
                Return True
            Else
                ' GetLastErrorDescription gives the DI API's text for the failed Add.
                SBOTools.SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_GenereDevisModele : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Return False
            End If
        Catch ex As Exception
            ' The stack trace is appended to the status bar text to help find where the exception
            ' was thrown.
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_GenereDevisModele : " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Return False
        End Try

    End Function
#End Region
    '-------------------------------------------------


End Module
