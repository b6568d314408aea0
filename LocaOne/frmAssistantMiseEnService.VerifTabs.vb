' Fills a service-setup wizard form's site address fields from the [@IXVINOR_Chantiers] table and
' validates the wizard's tabs 2, 3 and 4. The address routine writes straight into the form's user
' data sources (Nom, Adresse1 to Adresse3, CP, Ville). It looks the site up either by its code or
' by client plus typed site name. Each VerifTab function shows a message box and returns False at
' its first failing check. Tabs 2 and 3 also set PaneLevel back to the failing pane, while tab 4
' leaves the pane as it is. Recordsets are released in Finally blocks.
Imports ObsaTix
Imports LorriNo

Partial Module frmAssistantMiseEnService

    ''' <summary>
    ''' Looks up one site row and copies its name and address columns into the form's user data
    ''' sources. When codeChantier is given, the row is matched on the table's code. Otherwise it is
    ''' matched on the client held in the Client data source and the name typed in tNom. Only the
    ''' first returned row is used. When no row is found, the fields are left untouched and a
    ''' status-bar error is shown. Any exception is reported in the status bar with its stack trace
    ''' rather than thrown.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_RenseigneAdresse(ByVal NumDevis As String, ByVal pformUID As String, Optional ByVal codeChantier As String = Nothing)
        Dim CodeEquip As String = ""
        Dim CodeEC As String = ""
        Dim rset As SAPbobsCOM.Recordset
        Dim query As String

        Try
            rset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' Passing Nothing, the default, selects the client-and-name lookup; an empty string
            ' still takes the code path.
            If Not codeChantier Is Nothing Then
                rset.DoQuery("select * from [@IXVINOR_Chantiers] where [code]='" & Objets.StrClean(codeChantier) & "'")
                If rset.EoF = False Then
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx() = rset.Fields.Item("U_Nom").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx() = rset.Fields.Item("U_Adr1").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx() = rset.Fields.Item("U_Adr2").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx() = rset.Fields.Item("U_Adr3").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx() = rset.Fields.Item("U_CP").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx() = rset.Fields.Item("U_Ville").Value
                Else
                    SBOTools.SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_RenseigneAdresse : Nom de chantier non valide", CType(20, SAPbouiCOM.BoMessageTime), True)
                End If
            Else
                ' The site name comes from the tNom edit control's current text, while the client
                ' comes from the Client data source; both must match exactly for a row to be
                ' found.
                query = "Select * from [@IXVINOR_Chantiers] where U_codecli='" & Objets.StrClean(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Client").ValueEx()) & "' and U_Nom = '" & Objets.StrClean(CType(SBOforms.Item(pformUID).Items.Item("tNom").Specific, SAPbouiCOM.EditText).Value.ToString()) & "'"

                rset.DoQuery(query)

                If rset.EoF = False Then
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx() = rset.Fields.Item("U_Nom").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx() = rset.Fields.Item("U_Adr1").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx() = rset.Fields.Item("U_Adr2").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx() = rset.Fields.Item("U_Adr3").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx() = rset.Fields.Item("U_CP").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx() = rset.Fields.Item("U_Ville").Value
                Else
                    SBOTools.SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_RenseigneAdresse : Nom de chantier non valide", CType(20, SAPbouiCOM.BoMessageTime), True)
                End If
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_RenseigneAdresse : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(20, SAPbouiCOM.BoMessageTime), True)
        Finally
            ' Releases the COM recordset on every exit path, including after an exception.
            If rset IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(rset)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the contract tab and returns True only when all checks pass. A start date must be
    ''' entered and a contract template chosen. The DateMES-to-DateFin span must also fit within the
    ''' template's Duration from OCTT, counted as months of 31 days.
    ''' </summary>
    Function frmAssistantMiseEnService_VerifTab2(ByVal pFormUID As String) As Boolean
        Dim form As SAPbouiCOM.form = SBOforms.Item(pFormUID)

        If SBOTools.GetValEditText(pFormUID, "tDateDeb") = "" Then
            SBOapp.MessageBox("Veuillez renseigner une valeur dans le champ 'Date de Debut de contrat'", 1, "Ok")
            form.PaneLevel = 2
            Return False
        End If

        Dim combo As SAPbouiCOM.ComboBox
        combo = SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific
        ' Selected is Nothing when no combo entry has been picked; reading Selected.Value would
        ' then fail, so this check must come before the query.
        If combo.Selected Is Nothing Then
            SBOapp.MessageBox("Veuillez renseigner un modèle de contrat", 1, "Ok")
            form.PaneLevel = 2
            Return False
        Else
            Dim duree As SAPbobsCOM.Recordset
            duree = DirectCast(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            Try
            duree.DoQuery("SELECT Duration FROM OCTT WHERE TmpltName='" & Objets.StrClean(combo.Selected.Value) & "'")
            If Not duree.EoF Then
                Dim dateDeb As Date = CDate(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateMES").Value())
                Dim dateFin As Date = CDate(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateFin").Value())

                ' Each template month counts as 31 days, and the test is strictly greater than. A
                ' Duration of 12 gives a limit of 372 days, so spans of 365 and 372 days pass
                ' while 380 days is rejected.
                If DateDiff(DateInterval.Day, dateDeb, dateFin) > (CInt(duree.Fields.Item("Duration").Value) * 31) Then
                    SBOapp.MessageBox("Validation impossible, les dates dépassent la durée du modèle", 1, "Ok")
                    form.PaneLevel = 2
                    Return False
                End If
            Else
                ' No OCTT row carries the selected template name, so no duration can be checked.
                SBOapp.MessageBox("Le modèle de contrat n'est pas valide", 1, "Ok")
                form.PaneLevel = 2
                Return False
            End If
            Finally
                ' Runs whether validation passed or returned early from inside the Try.
                Runtime.InteropServices.Marshal.ReleaseComObject(duree)
            End Try
        End If
        Return True
    End Function

    ''' <summary>
    ''' Validates the documents tab, stopping at the first failure and returning the user to pane 3.
    ''' The incomplete-file option requires at least one justification, and each ticked
    ''' justification needs its detail. Every equipment grid row with Autres options or Tarif
    ''' spécial ticked also needs its text.
    ''' </summary>
    Function frmAssistantMiseEnService_VerifTab3(ByVal pFormUID As String) As Boolean
        Dim form As SAPbouiCOM.form = SBOforms.Item(pFormUID)

        If CType(SBOforms.Item(pFormUID).Items.Item("cDosNCmpl").Specific, SAPbouiCOM.OptionBtn).Selected() = True Then
            ' With the incomplete-file option selected, at least one of the two justification
            ' flags must be 'Y'.
            If form.DataSources.UserDataSources.Item("AttRefCli").ValueEx <> "Y" AndAlso form.DataSources.UserDataSources.Item("AutreIcplt").ValueEx <> "Y" Then
                SBOapp.MessageBox("Vous devez sélectionner un justificatif de dossier incomplet.", 1, "Ok")
                form.PaneLevel = 3
                Return False
            End If
        End If

        ' These checks run regardless of the option button, so a ticked flag is validated even
        ' when the file is not marked incomplete.
        If form.DataSources.UserDataSources.Item("AttRefCli").ValueEx = "Y" Then
            ' A selected value of '-' is rejected the same as no selection at all.
            If CType(SBOforms.Item(pFormUID).Items.Item("cAttentRef").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing = True OrElse CType(SBOforms.Item(pFormUID).Items.Item("cAttentRef").Specific, SAPbouiCOM.ComboBox).Selected.Value = "-" Then
                SBOapp.MessageBox("Vous devez sélectionner un justificatif d'attente ref. client", 1, "Ok")
                form.PaneLevel = 3
                Return False
            End If
        End If

        If form.DataSources.UserDataSources.Item("AutreIcplt").ValueEx = "Y" Then
            If SBOTools.GetValEditText(pFormUID, "tAttentAut") = "" Then
                SBOapp.MessageBox("Vous devez saisir un justificatif d'attente autres", 1, "Ok")
                form.PaneLevel = 3
                Return False
            End If
        End If

        Dim Grid As SAPbouiCOM.Grid = form.Items.Item("gDataFE").Specific
        ' DataTable rows are 0-based; the message shows i + 1 as the line number.
        For i As Integer = 0 To Grid.Rows.Count - 1
            If Grid.DataTable.GetValue("U_AUTRES_OPTIONS", i) = "Y" AndAlso Grid.DataTable.GetValue("U_AUTRES_OPT_TXT", i) = "" Then
                SBOapp.MessageBox("Vous devez saisir le détail des autres options ou désélectionner ""Autres options"" pour l'équipement """ + Grid.DataTable.GetValue("Article", i) + """ (Ligne " + (i + 1).ToString() + ")", 1, "Ok")
                form.PaneLevel = 3
                Return False
            End If

            If Grid.DataTable.GetValue("U_TARIF_SPECIAL", i) = "Y" AndAlso Grid.DataTable.GetValue("U_TARIF_SPEC_TXT", i) = "" Then
                SBOapp.MessageBox("Vous devez saisir le détail du calcul du tarif spécial ou désélectionner ""Tarif spécial"" pour l'équipement """ + Grid.DataTable.GetValue("Article", i) + """ (Ligne " + (i + 1).ToString() + ")", 1, "Ok")
                form.PaneLevel = 3
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Validates the quote-template tab. Five header fields must be filled, and every matrix row
    ''' needs its maintenance article and price. For IXVINOR_FAssMES, each row also needs its rental
    ''' article and price, plus buyback article and price when OptionRac is ticked. Unlike tabs 2
    ''' and 3, it does not change PaneLevel on failure.
    ''' </summary>
    Function frmAssistantMiseEnService_VerifTab4(ByVal pFormUID As String) As Boolean

        Dim formMS As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
        Dim mtxMS As SAPbouiCOM.Matrix = CType(formMS.Items.Item("mDevis").Specific, SAPbouiCOM.Matrix)

        Dim intI As Integer
        Dim msgValid As Boolean = True

        ' The whole quote template check is skipped for the IXVINOR_FAssMESP form type, which then
        ' always returns True.
        If formMS.TypeEx <> "IXVINOR_FAssMESP" Then

            ' Header checks stop at the first empty field, each with its own message.
            If SBOTools.GetValComboBox(pFormUID, "cCommercia") = "" Then
                SBOapp.MessageBox("Veuillez renseigner le commercial à indiquer sur le devis modèle", 1, "Ok")
                Return (False)
            End If

            If SBOTools.GetValComboBox(pFormUID, "cAdrLiv") = "" Then
                SBOapp.MessageBox("Veuillez renseigner l'adresse de livraison à indiquer sur le devis modèle", 1, "Ok")
                Return (False)
            End If

            If SBOTools.GetValEditText(pFormUID, "tDepLiv") = "" Then
                SBOapp.MessageBox("Veuillez renseigner le département de livraison à indiquer sur le devis modèle", 1, "Ok")
                Return (False)
            End If

            If SBOTools.GetValComboBox(pFormUID, "cModPay") = "" Then
                SBOapp.MessageBox("Veuillez renseigner le mode de paiement à indiquer sur le devis modèle", 1, "Ok")
                Return (False)

            End If

            If SBOTools.GetValComboBox(pFormUID, "cCdtPay") = "" Then
                SBOapp.MessageBox("Veuillez renseigner les conditions de paiement à indiquer sur le devis modèle", 1, "Ok")
                Return (False)
            End If


            ' Matrix rows are 1-based, so the loop starts at 1 and runs to RowCount inclusive.
            intI = 1
            ' msgValid acts as a stop flag: the failing row is still checked to its end, then the
            ' loop exits before the next row. For example, if row 2 of 5 lacks PrixEnt, rows 3 to
            ' 5 are never read. An empty matrix skips the loop and passes.
            While intI <= mtxMS.RowCount And msgValid = True

                If mtxMS.Columns.Item("ArticleEnt").Cells.Item(intI).Specific.value.ToString = "" Then
                    msgValid = False

                End If

                If mtxMS.Columns.Item("PrixEnt").Cells.Item(intI).Specific.value.ToString = "" Then
                    msgValid = False
                End If

                ' Rental and buyback columns are checked only for IXVINOR_FAssMES; other form
                ' types need only the maintenance article and price.
                If formMS.TypeEx = "IXVINOR_FAssMES" Then

                    If mtxMS.Columns.Item("ArticleLoc").Cells.Item(intI).Specific.value.ToString = "" Then
                        msgValid = False
                    End If

                    If mtxMS.Columns.Item("PrixLoc").Cells.Item(intI).Specific.value.ToString = "" Then
                        msgValid = False
                    End If
                    ' Buyback article and price are required only when the row's OptionRac
                    ' checkbox is ticked.
                    If CType(mtxMS.Columns.Item("OptionRac").Cells.Item(intI).Specific, SAPbouiCOM.CheckBox).Checked = True Then
                        If mtxMS.Columns.Item("ArticleRac").Cells.Item(intI).Specific.value.ToString = "" Then
                            msgValid = False
                        End If

                        If mtxMS.Columns.Item("PrixRac").Cells.Item(intI).Specific.value.ToString = "" Then
                            msgValid = False
                        End If
                    End If
                End If
                intI = intI + 1
            End While

            ' One generic message covers every matrix failure, without naming the row or column at
            ' fault.
            If msgValid = False Then
                SBOapp.MessageBox("Le modèle de devis n'est pas correctement renseigné." & vbNewLine & "Vous devez indiquer les articles de location et entretien, ainsi que leur prix, sur chaque ligne." + vbNewLine + "Si vous avez coché l'option rachat, vous devez également indiquer l'article et le prix correspondant à cette option.", 1, "Ok")
                Return (False)
            End If
        End If
        Return True
    End Function

End Module
