' Handles the renewal assistant form's combo and field changes. Picking a contract template fills
' the end date, rental type, frequency, document type and series, and changing the duration
' recomputes the end date. The arrears option locks the generation day, and choosing a document
' type rebuilds the series list. Template data comes from the OCTT table and the ContractTemplates
' object, and commitment limits come from the @IXVINOR_DEALFE row keyed by the TypeEng data
' source. Both duration routines raise the shared module flag EnCoursSelectModele while they run.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports LorriNo
Imports ObsaTix

Partial Module frmAssistantRenouvellement

    ''' <summary>
    ''' Runs when a contract template is chosen. It needs a start date, so it stops with a message
    ''' when tDateDeb is empty and leaves every field unchanged.
    ''' </summary>
    Sub frmAssistantRenouvellement_cModeleCon_ComboSelect(ByVal pFormUID As String)

        Dim oTmpl As SAPbobsCOM.ContractTemplates
        Dim cModeleCon As SAPbouiCOM.ComboBox
        Dim NewDateFin As Date
        Dim rsetT As SAPbobsCOM.Recordset

        If LorriNo.SBOTools.GetValEditText(pFormUID, "tDateDeb") = "" Then
            SBOapp.MessageBox("Veuillez renseigner une valeur dans le champ 'Date de Debut de contrat'")
            Exit Sub
        End If

        ' The module-level flag is reset in Finally even after an exception, so it reads True only
        ' while this routine is running.
        frmAssistantRenouvellement_EnCoursSelectModele = True
        Try
            oTmpl = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContractTemplates)
            cModeleCon = SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific

            rsetT = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' Missing template rows leave EoF True, which skips the duration, end date and rental
            ' type steps. The later user-field step still runs.
            rsetT.DoQuery("SELECT Duration, U_TypeLoc FROM OCTT WHERE TmpltName='" & StrClean(cModeleCon.Selected.Value) & "'")
            If rsetT.EoF = False Then
                Dim dateDeb As Date
                Dim dureeContrat As Integer
                dateDeb = CDate(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateMES").Value)

                dureeContrat = rsetT.Fields.Item("Duration").Value

                ' Only the IXVINOR_FAssREND form type applies the commitment limits and shows the
                ' duration controls. Other form types use the template duration as it is.
                If SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssREND" Then
                    Dim dureeMax As Integer
                    Dim dureeAff As Integer
                    dureeMax = SBOTools.GetSelect("Select isnull(U_DureeTotale, 0) FROM [@IXVINOR_DEALFE] where Code = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeEng").ValueEx) & "'")
                    dureeAff = SBOTools.GetSelect("Select isnull(U_DureeInitiale, 0) FROM [@IXVINOR_DEALFE] where Code = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeEng").ValueEx) & "'")
                    ' Keeps the larger of the template duration and the months still open under
                    ' the commitment (total minus initial). For example, a 12-month template with
                    ' U_DureeTotale 36 and U_DureeInitiale 24 gives max(12, 12) = 12.
                    dureeContrat = IIf(dureeContrat > dureeMax - dureeAff, dureeContrat, dureeMax - dureeAff)

                    Dim dureeNF As Integer = dureeContrat
                    ' If the old contract billed more months than the initial commitment, the
                    ' surplus reduces the firm months. For example, 30 billed months against 24
                    ' gives 12 - 6 = 6 firm months.
                    If xVal(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").Value) > dureeAff Then
                        dureeNF = dureeNF - (xVal(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").Value) - dureeAff)
                        SBOforms.Item(pFormUID).Items.Item("lDeal2").Specific.caption = "mois dont " & dureeNF.ToString & " fermes (Ancien contrat : " & SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").Value & " mois facturés)"
                    Else
                        ' If fewer months were billed than the initial commitment, the shortfall
                        ' is added to both the total and the firm months. For example, 20 billed
                        ' against 24 turns 12 into 16.
                        dureeContrat = dureeContrat + (dureeAff - xVal(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").Value))
                        dureeNF = dureeNF + (dureeAff - xVal(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").Value))
                        SBOforms.Item(pFormUID).Items.Item("lDeal2").Specific.caption = "mois (Ancien contrat : " & SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").Value & " mois facturés)"
                    End If


                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Duree").Value = dureeContrat

                    SBOforms.Item(pFormUID).Items.Item("lDeal1").Visible = True
                    SBOforms.Item(pFormUID).Items.Item("lDeal2").Visible = True
                    SBOforms.Item(pFormUID).Items.Item("tDuree").Visible = True
                Else
                    SBOforms.Item(pFormUID).Items.Item("lDeal1").Visible = False
                    SBOforms.Item(pFormUID).Items.Item("lDeal2").Visible = False
                    SBOforms.Item(pFormUID).Items.Item("tDuree").Visible = False
                End If

                ' The end date falls on the day before the same day-of-month, dureeContrat months
                ' after the start. So a start on the 1st with 12 months ends on the last day of
                ' the eleventh following month.
                NewDateFin = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, dureeContrat, dateDeb))

                ' The date is stored as a ddMMyyyy string in the DateFIN data source.
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateFIN").Value = Format(NewDateFin, "ddMMyyyy")
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeLoc").Value = rsetT.Fields.Item("U_TypeLoc").Value


            End If

            ' The template user fields are read through the ContractTemplates object, keyed by the
            ' selected template name.
            If oTmpl.GetByKey(StrClean(cModeleCon.Selected.Value)) Then
                Dim vStr As String

                vStr = oTmpl.UserFields.Fields.Item("U_IXVINOR_FQte").Value
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("FrequQte").Value = vStr

                vStr = oTmpl.UserFields.Fields.Item("U_IXVINOR_FUnite").Value
                If vStr <> "" Then
                    CType(SBOforms.Item(pFormUID).Items.Item("cFrequUnit").Specific, SAPbouiCOM.ComboBox).Select(vStr, SAPbouiCOM.BoSearchKey.psk_ByValue)
                End If

                vStr = oTmpl.UserFields.Fields.Item("U_IXVINOR_TypeDoc").Value
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeDoc").Value = vStr
                If vStr <> "" Then
                    ' Rebuilds the cSouche list for the new document type. This must happen before
                    ' the template's series is selected below, or the value would not be among the
                    ' combo's entries.
                    frmAssistantRenouvellement_cTypeDoc_Select(pFormUID)
                End If

                vStr = oTmpl.UserFields.Fields.Item("U_IXVINOR_Souche").Value
                CType(SBOforms.Item(pFormUID).Items.Item("cSouche").Specific, SAPbouiCOM.ComboBox).Select(vStr, SAPbouiCOM.BoSearchKey.psk_ByValue)


            End If


        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : frmAssistantRenouvellement_cModeleCon_ComboSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(5, SAPbouiCOM.BoMessageTime), SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        Finally
            frmAssistantRenouvellement_EnCoursSelectModele = False
        End Try

    End Sub

    ''' <summary>
    ''' Recomputes the end date. With pDurationUpdate False, the duration comes from the template,
    ''' or from the Duree data source on the IXVINOR_FAssREND form. With True, it always comes from
    ''' Duree and the firm-months caption is refreshed. This routine does nothing when no template
    ''' is selected.
    ''' </summary>
    Sub frmAssistantRenouvellement_RecalculDateFin(ByVal pFormUID As String, Optional ByVal pDurationUpdate As Boolean = False)

        Dim dureeContrat As Integer
        Dim NewDateFin As Date
        Dim cModeleCon As SAPbouiCOM.ComboBox
        Dim rsetT As SAPbobsCOM.Recordset

        If LorriNo.SBOTools.GetValEditText(pFormUID, "tDateDeb") = "" Then
            SBOapp.MessageBox("Veuillez renseigner une valeur dans le champ 'Date de Debut de contrat'")
            Exit Sub
        End If

        frmAssistantRenouvellement_EnCoursSelectModele = True
        Try

            cModeleCon = SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific

            If Not cModeleCon.Selected Is Nothing Then
                rsetT = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                rsetT.DoQuery("SELECT Duration, U_TypeLoc FROM OCTT WHERE TmpltName='" & StrClean(cModeleCon.Selected.Value) & "'")

                ' If the template row is missing and pDurationUpdate is False, the duration stays
                ' 0. The end date then becomes the day before the start.
                dureeContrat = 0
                If Not pDurationUpdate Then

                    If rsetT.EoF = False Then

                        dureeContrat = rsetT.Fields.Item("Duration").Value

                        If SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssREND" Then
                            ' The IXVINOR_FAssREND form type keeps the duration already computed
                            ' or typed into Duree rather than the raw template duration.
                            dureeContrat = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Duree").Value
                        Else
                            SBOforms.Item(pFormUID).Items.Item("lDeal1").Visible = False
                            SBOforms.Item(pFormUID).Items.Item("lDeal2").Visible = False
                            SBOforms.Item(pFormUID).Items.Item("tDuree").Visible = False
                        End If

                    End If

                End If

                ' This branch does not check the form type; it assumes the TypeEng, Duree and
                ' DureeFact data sources exist.
                If pDurationUpdate Then
                    Dim dureeMax As Integer
                    Dim dureeAff As Integer

                    dureeMax = SBOTools.GetSelect("Select isnull(U_DureeTotale, 0) FROM [@IXVINOR_DEALFE] where Code = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeEng").ValueEx) & "'")
                    dureeAff = SBOTools.GetSelect("Select isnull(U_DureeInitiale, 0) FROM [@IXVINOR_DEALFE] where Code = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeEng").ValueEx) & "'")
                    dureeContrat = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Duree").Value

                    Dim dureeNF As Integer = dureeContrat
                    ' Firm months are capped so that billed plus new months cannot exceed
                    ' U_DureeTotale. For example, a total of 36 with 30 billed and 12 requested
                    ' gives 42 > 36, so 6 months are firm.
                    If xVal(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").Value) + dureeContrat > dureeMax Then
                        dureeNF = dureeMax - xVal(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").Value)
                        SBOforms.Item(pFormUID).Items.Item("lDeal2").Specific.caption = "mois dont " & dureeNF.ToString & " fermes (Ancien contrat : " & SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").Value & " mois facturés)"
                    Else

                        SBOforms.Item(pFormUID).Items.Item("lDeal2").Specific.caption = "mois (Ancien contrat : " & SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").Value & " mois facturés)"
                    End If
                End If

                Dim dateDeb As Date
                dateDeb = CDate(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateMES").Value)
                NewDateFin = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, dureeContrat, dateDeb))

                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateFIN").Value = Format(NewDateFin, "ddMMyyyy")

            End If

        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : frmAssistantRenouvellement_RecalculDateFin : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(5, SAPbouiCOM.BoMessageTime), SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        Finally
            frmAssistantRenouvellement_EnCoursSelectModele = False
        End Try

    End Sub

    ''' <summary>
    ''' Choosing "Y" forces the generation day to 1 and locks it. Any other value only unlocks the
    ''' field and keeps whatever value it holds.
    ''' </summary>
    Sub frmAssistantRenouvellement_cTermEchu_ComboSelect(ByVal pFormUID As String)

        Try

            If LorriNo.SBOTools.GetValComboBox(pFormUID, "cTermEchu") = "Y" Then
                LorriNo.SBOTools.SetValEditText(pFormUID, "tJourGen", "1", False)
                SBOforms.Item(pFormUID).Items.Item("tJourGen").Enabled = False
            Else
                SBOforms.Item(pFormUID).Items.Item("tJourGen").Enabled = True

            End If

        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : frmAssistantRenouvellement_cTermEchu_ComboSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(5, SAPbouiCOM.BoMessageTime), SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try


    End Sub

    ''' <summary>
    ''' Fills cSouche with the numbering series whose NNM1 ObjectCode matches the chosen document
    ''' type. An extra "0" default entry is always placed first.
    ''' </summary>
    Sub frmAssistantRenouvellement_cTypeDoc_Select(ByVal pFormUID As String, Optional ByVal pConserveSelect As Boolean = False, Optional ByVal DefaultSouche As String = Nothing)

        Dim vFormsty As Integer
        Dim Query As String
        Dim cSouche As SAPbouiCOM.ComboBox
        Dim rsSeries As SAPbobsCOM.Recordset


        Try
            cSouche = SBOforms.Item(pFormUID).Items.Item("cTypeDoc").Specific
            ' Only "F", "L" and "C" set a code (13, 15, 17). Any other value leaves vFormsty at 0,
            ' which is still used in the query.
            Select Case cSouche.Selected.Value
                Case "F"
                    vFormsty = 13
                Case "L"
                    vFormsty = 15
                Case "C"
                    vFormsty = 17
            End Select

            Query = "SELECT Series, SeriesName FROM NNM1 WHERE ObjectCode=" & vFormsty.ToString

            rsSeries = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rsSeries.DoQuery(Query)

            cSouche = SBOforms.Item(pFormUID).Items.Item("cSouche").Specific
            ' Removing index 0 until the count reaches zero empties the combo whatever its size,
            ' so no entries remain from an earlier document type.
            While cSouche.ValidValues.Count > 0
                cSouche.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End While

            cSouche.ValidValues.Add("0", "(souche par défaut)")
            While rsSeries.EoF = False
                cSouche.ValidValues.Add(rsSeries.Fields.Item("Series").Value.ToString, rsSeries.Fields.Item("SeriesName").Value.ToString)

                ' DefaultSouche is applied only if it matches one of the loaded series. A value
                ' that matches nothing leaves the data source as it was.
                If Not DefaultSouche Is Nothing AndAlso rsSeries.Fields.Item("Series").Value.ToString = DefaultSouche Then
                    SBOTools.SetValDataSource(pFormUID, "Souche", DefaultSouche, True)
                End If

                rsSeries.MoveNext()
            End While

            ' When pConserveSelect is False, this resets Souche to "0". That overwrites any
            ' DefaultSouche just applied, so a default series survives only with pConserveSelect
            ' True or a selection already present.
            If pConserveSelect = False OrElse cSouche.Selected Is Nothing Then
                SBOTools.SetValDataSource(pFormUID, "Souche", "0", True)
            End If

        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : frmAssistantRenouvellement_cTypeDoc_Select : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(5, SAPbouiCOM.BoMessageTime), SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try

    End Sub

End Module
