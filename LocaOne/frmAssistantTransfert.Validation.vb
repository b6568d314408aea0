' Validates the transfer assistant form, hands off to the FE (feuille de vie) or service-contract
' transfer routine, and fills the form's site address fields from the database. For forms other
' than type IXVINOR_FAssTRFW, validation first checks that a site and a client are set and asks
' the user to confirm the market of the selected contract. It then resets the model-contract
' selection parameters, requires a date and a delivery department, dispatches on the cTypeSelec
' combo and corrects the service contract next key. The address routine writes into the same user
' data sources that validation reads (Nom, depliv and the address fields).
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports LorriNo
Imports System.Text.UnicodeEncoding
Imports System.Data.SqlClient
Imports ObsaTix

Partial Module frmAssistantTransfert

    ''' <summary>
    ''' Each failed check shows a message and stops, so nothing is transferred unless every check
    ''' passes.
    ''' </summary>
    Public Sub frmAssistantTransfert_Validation(ByVal pFormUID As String)
        Dim Marche As String
        Dim MarcheSelec As String

        SBOTools.AddLog("frmAssistantTransfert_Validation", BoLogLevel.ll_Info)
        'Controle de la cohérence du chantier et du client lors du passage de CS en FE

        Dim oRecordset As SAPbobsCOM.Recordset = Nothing
        Dim oGrid As SAPbouiCOM.Grid

        ' Forms of type IXVINOR_FAssTRFW skip both the site/client check and the market
        ' confirmation and go straight to the date and department checks.
        If SBOForms.Item(pFormUID).TypeEx <> "IXVINOR_FAssTRFW" Then


            ' Because the test uses Or, either empty value on its own blocks validation.
            If SBOForms.Item(pFormUID).DataSources.UserDataSources.Item("Nom").ValueEx = "" Or SBOForms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode").ValueEx = "" Then
                SBOApp.MessageBox("Le chantier et/ou le client n'est pas renseigné. Validation Impossible")
                Exit Sub
            Else 'Chantier et client renseignés


                'Controle sur le remplacement du marché
                Try
                oRecordset = SBOComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oGrid = SBOApp.Forms.Item(pFormUID).Items.Item("gSelection").Specific

                ' The source document comes from the first column of the first selected row, taken
                ' in row order and mapped to its DataTable row. With "E" it is an FE number,
                ' converted with CInt and mapped by GetCSLocFromFE to its contract code; otherwise
                ' it is already the contract code. For example, a row holding 123 under "E"
                ' queries the code returned by GetCSLocFromFE(123).
                If CType(SBOForms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value = "E" Then
                    oRecordset.DoQuery("Select U_NumDevis from [@IXVINOR_ContratService] where code='" & GetCSLocFromFE(CInt(oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder))))).ToString & "'")
                Else
                    oRecordset.DoQuery("Select U_NumDevis from [@IXVINOR_ContratService] where code='" & Objets.StrClean(oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder))).ToString) & "'")
                End If

                ' If the contract is not found, no market comparison or prompt takes place.
                If Not oRecordset.EoF Then
                    ' The contract's U_NumDevis is looked up as a DocNum in OQUT to get the
                    ' quotation's market, which is then compared with the market chosen in the
                    ' cMarche combo.
                    MarcheSelec = SBOTools.GetSelect("Select U_Marche from OQUT where DocNum = '" & Objets.StrClean(oRecordset.Fields.Item(0).Value.ToString) & "'")
                    Marche = SBOTools.GetValComboBox(pFormUID, "cMarche")

                    If MarcheSelec <> Marche Then
                        ' Button 1 is "Confirmer" and any other answer abandons validation. For
                        ' example, quotation market "A" with combo value "B" raises this warning.
                        If SBOApp.MessageBox("ATTENTION. Vous avez modifié le marché du contrat." & ControlChars.NewLine & "Vous devrez vérifier les conditions tarifaires liées sur le devis modèle.", 2, "Confirmer", "Annuler") <> 1 Then
                            Exit Sub
                        End If
                    Else
                        ' When both markets are equal and non-empty the user must still confirm;
                        ' when both are empty no prompt appears.
                        If MarcheSelec <> "" Then
                            If SBOApp.MessageBox("ATTENTION. Le marché du contrat n'a pas été modifié." & ControlChars.NewLine & "Merci de confirmer que le marché est correct.", 2, "Confirmer", "Annuler") <> 1 Then
                                Exit Sub
                            End If
                        End If
                    End If
                End If
                Finally
                    ' There is no Catch, so a query or grid error propagates to the caller once
                    ' the recordset COM object has been released.
                    If oRecordset IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(oRecordset)
                End Try
            End If
        End If


        ' This reset runs for every form type and before the date check, so the parameters are
        ' reset even when validation then stops on a missing date or department.
        frmSelectionModeleContrat.ResetParam()

        ' A missing date only shows the message; the Else branch holding the rest of the
        ' validation is skipped.
        If SBOTools.GetValEditText(pFormUID, "DateTrf") = "" Then

            SBOApp.MessageBox("Veuillez renseigner la date de l'opération")

        Else
            'On a le client, le chantier et la date
            'Par ailleurs, le DEP LIV est il bien renseigné ? 
            If SBOForms.Item(pFormUID).DataSources.UserDataSources.Item("depliv").ValueEx = "" Or SBOForms.Item(pFormUID).DataSources.UserDataSources.Item("depliv").ValueEx = "0" Then

                ' A department value of "0" counts as not set, just like an empty one.
                SBOApp.MessageBox("Le département de livraison n'est pas renseigné. Validation Impossible")
                Exit Sub
            End If

            ' The same combo used in the market check selects the routine: "E" for FE and any
            ' other value for service contracts.
            Select Case CType(SBOForms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value
                Case "E" 'Feuille de vie
                    frmAssistantTransfert_DoValidationFE(pFormUID)

                Case Else 'Contrat de service
                    frmAssistantTransfert_DoValidationCS(pFormUID)

            End Select

            ' This runs after either routine; a failure is reported with SBOTools.LastErrorString
            ' but does not undo the transfer.
            If Not SBOTools.CorrectServiceContractNextKey() Then
                SBOTools.SetStatusBarMessage("LocaOne : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            End If

        End If
    End Sub



    ''' <summary>
    ''' Chooses its source by priority: a quotation number first, then a site code, then the client
    ''' code and site name typed on the form. Errors, including a NumDevis that CInt cannot convert,
    ''' are caught and shown on the status bar.
    ''' </summary>
    Public Sub frmAssistantTransfert_RenseigneAdresse(ByVal NumDevis As String, ByVal pformUID As String, Optional ByVal codeChantier As String = Nothing)
        Dim nomChantier As String = ""
        Dim CardCode As String = ""
        Dim strSQL As String
        Dim oRecordset As SAPbobsCOM.Recordset = Nothing
        Try
            oRecordset = SBOComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            If NumDevis IsNot Nothing Then
                ' NumDevis goes through CInt and is concatenated unquoted, because DocNum is
                ' compared as a number.
                strSQL = "select cardCode, U_IXVINOR_Chantier, U_DEP_LIV from OQUT where Docnum=" & CInt(NumDevis).ToString & ""
                oRecordset.DoQuery(strSQL)
                If Not oRecordset.EoF Then
                    nomChantier = oRecordset.Fields.Item("U_IXVINOR_Chantier").Value
                    CardCode = oRecordset.Fields.Item("cardcode").Value
                    ' depliv is taken from the quotation before the site lookup, so it is updated
                    ' whether or not a site is then found.
                    SBOForms.Item(pformUID).DataSources.UserDataSources.Item("depliv").ValueEx = oRecordset.Fields.Item("U_DEP_LIV").Value
                End If
                ' If the quotation is not found, nomChantier stays empty and the Else branch
                ' clears the address fields.
                If nomChantier.Trim() <> "" Then
                    oRecordset.DoQuery("select * from [@IXVINOR_Chantiers] where U_codecli='" & Objets.StrClean(CardCode) & "' and U_Nom = '" & Objets.StrClean(nomChantier) & "'")
                    ' The site must match both the quotation's client and its site name; if none
                    ' matches, the address fields keep their previous values.
                    If Not oRecordset.EoF Then
                        SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = oRecordset.Fields.Item("U_Nom").Value
                        SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = oRecordset.Fields.Item("U_Adr1").Value
                        SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = oRecordset.Fields.Item("U_Adr2").Value
                        SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = oRecordset.Fields.Item("U_Adr3").Value
                        SBOForms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = oRecordset.Fields.Item("U_CP").Value
                        SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = oRecordset.Fields.Item("U_Ville").Value
                    End If
                Else
                    ' Only the six address fields are cleared; depliv keeps whatever the quotation
                    ' lookup set.
                    SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = ""
                    SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = ""
                    SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = ""
                    SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = ""
                    SBOForms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = ""
                    SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = ""
                End If
            Else
                If codeChantier IsNot Nothing Then
                    oRecordset.DoQuery("select * from [@IXVINOR_Chantiers] where [code]='" & Objets.StrClean(codeChantier) & "'")
                    If Not oRecordset.EoF Then
                        SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = oRecordset.Fields.Item("U_Nom").Value
                        SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = oRecordset.Fields.Item("U_Adr1").Value
                        SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = oRecordset.Fields.Item("U_Adr2").Value
                        SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = oRecordset.Fields.Item("U_Adr3").Value
                        SBOForms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = oRecordset.Fields.Item("U_CP").Value
                        SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = oRecordset.Fields.Item("U_Ville").Value
                    Else
                        ' An unknown site code only shows a status bar message and leaves the
                        ' address fields as they were.
                        SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_RenseigneAdresse : Nom de chantier non valide", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                    End If
                Else
                    ' The edit texts' current values are read rather than the data sources, and
                    ' the site name is trimmed before matching.
                    oRecordset.DoQuery("Select * from [@IXVINOR_Chantiers] where U_codecli='" & Objets.StrClean(CType(SBOForms.Item(pformUID).Items.Item("cardCode").Specific, SAPbouiCOM.EditText).Value.ToString) _
                                           & "' and U_Nom = '" & Objets.StrClean(CType(SBOForms.Item(pformUID).Items.Item("Nom").Specific, SAPbouiCOM.EditText).Value.ToString.Trim()) & "'")
                    If Not oRecordset.EoF Then
                        ' Nom is rewritten with the stored U_Nom, so the typed name is replaced by
                        ' the stored one.
                        SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = oRecordset.Fields.Item("U_Nom").Value
                        SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = oRecordset.Fields.Item("U_Adr1").Value
                        SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = oRecordset.Fields.Item("U_Adr2").Value
                        SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = oRecordset.Fields.Item("U_Adr3").Value
                        SBOForms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = oRecordset.Fields.Item("U_CP").Value
                        SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = oRecordset.Fields.Item("U_Ville").Value
                    Else
                        ' Unlike the site-code branch, an unmatched client and name clears all six
                        ' fields. The resulting empty Nom then blocks
                        ' frmAssistantTransfert_Validation for the form types it checks.
                        SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = ""
                        SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = ""
                        SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = ""
                        SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = ""
                        SBOForms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = ""
                        SBOForms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = ""
                    End If
                End If
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_RenseigneAdresse : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        Finally
            ' The recordset is released on every path, including after a caught error.
            If oRecordset IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(oRecordset)
        End Try
    End Sub

End Module
