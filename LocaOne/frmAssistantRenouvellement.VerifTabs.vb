' Validates two panes of a contract renewal wizard before the user may move on, each function
' returning False after showing a message box when a check fails. VerifTab4 checks the contract
' start date and template, then checks durations against the template's Duration read from OCTT.
' VerifTab5 checks the sales rep, delivery address and every row of the quote matrix, then
' compares the market of the renewed contract's quote with the newly chosen one. The form's TypeEx
' decides which checks run. Option Strict Off is what lets the matrix cells be read late-bound
' through Specific.value.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports System.Data.DataSet
Imports LorriNo.SBOTools
Imports ObsaTix.ObjEventsGestion
Imports System.Windows.Forms
Imports ObsaTix.Objets

Partial Module frmAssistantRenouvellement

    ''' <summary>
    ''' Returns True only when every pane-4 check passes; each failure also sets PaneLevel to 4 so
    ''' the wizard shows the offending pane again.
    ''' </summary>
    Function frmAssistantRenouvellement_VerifTab4(ByVal pFormUID As String) As Boolean
        Dim oform As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
        Dim oCombo As SAPbouiCOM.ComboBox
        Dim sDateDebutCon As Date
        Dim sDateFinCon As Date
        Dim DureeMODcontrat As Integer
        Dim DureeMod As Integer
        Dim DureeTot As Integer
        Dim DureeAjout As Integer



        If GetValEditText(pFormUID, "tDateDeb") = "" Then
            SBOapp.MessageBox("Veuillez renseigner une valeur dans le champ 'Date de Debut de contrat'", 1, "Ok")
            oform.PaneLevel = 4
            Return False
        End If

        oCombo = SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific
        If oCombo.Selected Is Nothing Then
            SBOapp.MessageBox("Veuillez renseigner un modèle de contrat", 1, "Ok")
            oform.PaneLevel = 4
            Return False
        End If

        ' Only the FAssREND form type enforces a minimum total billing duration, read from the
        ' engagement type chosen in the TypeEng data source.
        If oform.TypeEx = "IXVINOR_FAssREND" Then
            DureeTot = CInt(GetSelect("Select isnull(U_DureeTotale, 0) FROM [@IXVINOR_DEALFE] where Code = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeEng").ValueEx) & "'"))
            DureeAjout = CInt(xVal(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").Value))
            DureeMod = CInt(xVal(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Duree").Value))
            DureeMODcontrat = DureeMod

            ' The months already billed plus the new duration must reach the total, e.g. DureeTot
            ' 60, DureeAjout 24, Duree 30 gives 54 < 60, so the message asks for at least 36
            ' months.
            If DureeAjout + DureeMod < DureeTot Then
                SBOapp.MessageBox("Veuillez renseigner une durée au moins égale à " & (DureeTot - DureeAjout).ToString & " mois pour atteindre une durée totale de facuration de " & DureeTot.ToString & " mois.", 1, "Ok")
                oform.PaneLevel = 4
                Return False
            End If
        End If

        Dim oRset As SAPbobsCOM.Recordset
        ' The Finally block releases this COM recordset even when one of the Return False
        ' statements inside the Try leaves early.
        oRset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
        oRset.DoQuery("SELECT Duration FROM OCTT WHERE TmpltName='" & StrClean(oCombo.Selected.Value) & "'")
        If oRset.EoF = False Then
            sDateDebutCon = oform.DataSources.UserDataSources.Item("DateMES").Value
            sDateFinCon = oform.DataSources.UserDataSources.Item("DateFin").Value
            If Not SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssREND" Then
                ' The template duration is in months and is turned into days at 31 per month, so a
                ' 12-month template allows up to 372 days between DateMES and DateFin.
                If DateDiff(DateInterval.Day, sDateDebutCon, sDateFinCon) > CInt(oRset.Fields.Item("Duration").Value) * 31 Then
                    SBOapp.MessageBox("Validation impossible, les dates dépassent la durée du modèle", 1, "Ok")
                    oform.PaneLevel = 4
                    Return False
                End If
            Else
                ' For FAssREND the dates are not checked; instead the entered duration may not be
                ' shorter than the template's, e.g. template 36 with Duree 24 is rejected.
                DureeMODcontrat = CInt(xVal(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Duree").Value))
                If CInt(oRset.Fields.Item("Duration").Value) > DureeMODcontrat Then
                    SBOapp.MessageBox("Validation impossible, la durée du contrat ne peut être inférieur à " & CInt(oRset.Fields.Item("Duration").Value).ToString & " mois", 1, "Ok")
                    oform.PaneLevel = 4
                    Return False
                End If
            End If
        Else
            ' Reached when no template with the selected name exists in OCTT.
            SBOapp.MessageBox("Le modèle de contrat n'est pas valide", 1, "Ok")
            oform.PaneLevel = 4
            Return False
        End If
        Finally
            Runtime.InteropServices.Marshal.ReleaseComObject(oRset)
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Form type FAssRENP skips every check and returns True; unlike VerifTab4, failures here leave
    ''' PaneLevel unchanged.
    ''' </summary>
    Function frmAssistantRenouvellement_VerifTab5(ByVal pFormUID As String) As Boolean
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oform As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
        Dim i As Integer
        Dim blolign As Boolean
        Dim oRset As SAPbobsCOM.Recordset

        oMatrix = oform.Items.Item("mDevis").Specific
        blolign = True

        If oform.TypeEx <> "IXVINOR_FAssRENP" Then
            If GetValComboBox(pFormUID, "cCommercia") = "" Then
                SBOapp.MessageBox("Veuillez renseigner le commercial à indiquer sur le devis modèle", 1, "Ok")
                Return False
            End If

            If GetValComboBox(pFormUID, "cAdrLiv") = "" Then
                SBOapp.MessageBox("Veuillez renseigner l'adresse de livraison à indiquer sur le devis modèle", 1, "Ok")
                Return False
            End If


            i = 1
            ' Rows are 1-based; once a row is found incomplete, the rest of that row is still
            ' checked, then the loop stops.
            While i <= oMatrix.RowCount And blolign = True
                If oMatrix.Columns.Item("ArticleEnt").Cells.Item(i).Specific.value.ToString = "" Then
                    blolign = False
                End If
                If oMatrix.Columns.Item("PrixEnt").Cells.Item(i).Specific.value.ToString = "" Then
                    blolign = False
                End If
                ' Rental item and price columns are required only for the FAssREN and FAssREND
                ' form types, and buyback item and price only on rows whose OptionRac box is
                ' ticked.
                If oform.TypeEx = "IXVINOR_FAssREN" OrElse oform.TypeEx = "IXVINOR_FAssREND" Then
                    If oMatrix.Columns.Item("ArticleLoc").Cells.Item(i).Specific.value.ToString = "" Then
                        blolign = False
                    End If
                    If oMatrix.Columns.Item("PrixLoc").Cells.Item(i).Specific.value.ToString = "" Then
                        blolign = False
                    End If
                    If CType(oMatrix.Columns.Item("OptionRac").Cells.Item(i).Specific, SAPbouiCOM.CheckBox).Checked = True Then
                        If oMatrix.Columns.Item("ArticleRac").Cells.Item(i).Specific.value.ToString = "" Then
                            blolign = False
                        End If
                        If oMatrix.Columns.Item("PrixRac").Cells.Item(i).Specific.value.ToString = "" Then
                            blolign = False
                        End If
                    End If
                End If
                i += 1
            End While


            If blolign = False Then
                SBOapp.MessageBox("Le modèle de devis n'est pas correctement renseigné." & vbCrLf & _
                                  "Vous devez indiquer les articles de location et entretien, ainsi que leur prix, sur chaque ligne." & vbCrLf & _
                                  "Si vous avez coché l'option rachat, vous devez également indiquer l'article et le prix correspondant à cette option.", 1, "Ok")
                Return False
            End If


            oRset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)


            ' For FAssREND with selection type "C", the contract code is the first column of the
            ' first selected row in the selection grid; otherwise it comes from the NumContrat
            ' data source.
            If SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssREND" And CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value = "C" Then
                Dim oGrid As SAPbouiCOM.Grid
                oGrid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
                oRset.DoQuery("Select U_NumDevis from [@IXVINOR_ContratService] where code='" & StrClean(oGrid.DataTable.GetValue(0, oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString) & "'")
            Else
                oRset.DoQuery("Select U_NumDevis from [@IXVINOR_ContratService] where code='" & StrClean(GetValDataSource(pFormUID, "NumContrat", True)) & "'")
            End If

            ' If the contract has no row, the market check is skipped and the function returns
            ' True.
            If oRset.EoF = False Then
                'Vérification du marché
                Dim sMarcheOrg As String = GetSelect("Select U_Marche from OQUT where DocNum = '" & StrClean(oRset.Fields.Item(0).Value.ToString) & "'")
                Dim sMarcheNew As String = GetValComboBox(pFormUID, "cMarche")
                ' Either prompt makes the result depend on the user: only button 1, "Confirmer",
                ' lets validation pass, and "Annuler" returns False.
                If sMarcheOrg <> sMarcheNew Then
                    Return SBOapp.MessageBox("ATTENTION. Vous avez modifié le marché du contrat par rapport au contrat renouvellé." & vbCrLf & _
                                      "Merci de confirmer que les conditions tarifaire lié au devis sont valide.", 2, "Confirmer", "Annuler") = 1
                Else
                    ' When both markets are empty no confirmation is asked and validation passes.
                    If sMarcheOrg <> "" Then
                        Return SBOapp.MessageBox("ATTENTION. Le marché du contrat est identique au contrat renouvellé." & vbCrLf & _
                                      "Merci de confirmer que le marché est correct.", 2, "Confirmer", "Annuler") = 1
                    End If
                End If
            End If
        End If


        Return True
    End Function


End Module
