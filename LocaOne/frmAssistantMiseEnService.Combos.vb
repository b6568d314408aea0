' Handles combo-box choices on the service-commissioning assistant form. Picking a contract
' template derives the end date from the start date and the template's duration, then copies the
' rental type, billing frequency, document type and series into the form. When the template has a
' document type, the document-type handler rebuilds the series list before the template's series
' is selected. The term combo locks the generation day to 1 for "Y". A module-level flag is true
' while a template selection runs.
Option Explicit On

Imports SAPbobsCOM
Imports SAPbouiCOM

Imports LorriNo
Imports ObsaTix

Partial Module frmAssistantMiseEnService

    Public Sub frmAssistantMiseEnService_cModeleCon_ComboSelect(ByVal pFormUID As String, Optional ByVal OnlyDateFin As Boolean = False)
        Dim oComboBox As SAPbouiCOM.ComboBox
        Dim oRs As SAPbobsCOM.Recordset
        Dim DatedeFin As Date
        Dim oCT As SAPbobsCOM.ContractTemplates
        Dim xVal As String

        ' Stops before the flag is set when the start-date field is empty. The end date below is
        ' computed from the DateMES data source.
        If SBOTools.GetValEditText(pFormUID, "tDateDeb") = "" Then
            'Aucune date de contrat renseignée - message à l'utilisateur
            SBOapp.MessageBox("Veuillez renseigner une valeur dans le champ 'Date de Debut de contrat'")
            Exit Sub
        End If

        ' Finally clears this flag on every return from the Try block, including both early exits.
        frmAssistantMiseEnService_EnCoursSelectModele = True

        Try
            oCT = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContractTemplates)

            oComboBox = SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific

            If oComboBox.Selected Is Nothing Then
                frmAssistantMiseEnService_EnCoursSelectModele = False
                Exit Sub
            End If

            oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The template name goes through StrClean before it is placed in the query. Duration
            ' is used below as a number of months.
            oRs.DoQuery("SELECT Duration, U_TypeLoc FROM OCTT WHERE TmpltName='" & ObsaTix.Objets.StrClean(oComboBox.Selected.Value) & "'")

            If Not oRs.EoF Then
                DatedeFin = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateMES").Value
                ' Adds Duration months, then subtracts one day. A start on the 15th with Duration
                ' 12 ends on the 14th of the same month a year later. When the month has fewer
                ' days, DateAdd clamps to its last day, and the one day is taken off that.
                DatedeFin = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, CInt(oRs.Fields.Item("Duration").Value), DatedeFin))

                ' The DateFIN data source receives the end date as ddMMyyyy text.
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateFIN").Value = Format(DatedeFin, "ddMMyyyy")
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeLoc").Value = oRs.Fields.Item("U_TypeLoc").Value
            End If

            ' If no template has this key, the frequency, document type and series stay unchanged.
            If oCT.GetByKey(ObsaTix.Objets.StrClean(oComboBox.Selected.Value)) Then
                ' With OnlyDateFin, only DateFIN and TypeLoc are refreshed. The exit still runs
                ' Finally.
                If OnlyDateFin Then Exit Sub

                ' - Fréquence de facturation : permettra de mettre à jour le post
                xVal = oCT.UserFields.Fields.Item("U_IXVINOR_FQte").Value
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("FrequQte").Value = xVal
                xVal = oCT.UserFields.Fields.Item("U_IXVINOR_FUnite").Value
                ' An empty unit leaves the current unit selection as it is.
                If xVal <> "" Then
                    CType(SBOforms.Item(pFormUID).Items.Item("cFrequUnit").Specific, SAPbouiCOM.ComboBox).Select(xVal, SAPbouiCOM.BoSearchKey.psk_ByValue)
                End If

                xVal = oCT.UserFields.Fields.Item("U_IXVINOR_TypeDoc").Value
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeDoc").Value = xVal

                If xVal <> "" Then
                    ' Passes False, so the series combo is refilled for this document type and set
                    ' to its default entry before the template's series is selected.
                    Call frmAssistantMiseEnService_cTypeDoc_Select(pFormUID, False)
                End If

                xVal = oCT.UserFields.Fields.Item("U_IXVINOR_Souche").Value
                ' Selects by value among the entries just loaded. Any error here is shown in the
                ' status bar by the Catch block.
                CType(SBOforms.Item(pFormUID).Items.Item("cSouche").Specific, SAPbouiCOM.ComboBox).Select(xVal, SAPbouiCOM.BoSearchKey.psk_ByValue)
            End If

        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : frmAssistantMiseEnService_cModeleCon_ComboSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error)
        Finally
            frmAssistantMiseEnService_EnCoursSelectModele = False
        End Try
    End Sub

    Public Sub frmAssistantMiseEnService_cTermEchu_ComboSelect(ByVal pFormUID As String)
        Try
            ' Si on utilise la valeur YEarly,
            ' on fixe le terme de "Jour" à 1 et on ne doit pas pouvoir le modifier
            If SBOTools.GetValComboBox(pFormUID, "cTermEchu") = "Y" Then
                ' "Y" forces the day to 1 and disables the field. Any other value re-enables it
                ' but keeps the day already there.
                SBOTools.SetValEditText(pFormUID, "tJourGen", "1", False)
                SBOforms.Item(pFormUID).Items.Item("tJourGen").Enabled = False
            Else
                SBOforms.Item(pFormUID).Items.Item("tJourGen").Enabled = True
            End If
        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : frmAssistantMiseEnService_cModeleCon_ComboSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Refills the series combo with the numbering series for the chosen document type. Unless
    ''' pConserveSelect is True, it then selects the default entry.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_cTypeDoc_Select(ByVal pFormUID As String, Optional ByVal pConserveSelect As Boolean = False)
        Dim oRS As SAPbobsCOM.Recordset
        Dim SQLQuery As String
        Dim ObjectCodeSeries As Integer
        Dim ComboBox As SAPbouiCOM.ComboBox

        Try
            ComboBox = SBOforms.Item(pFormUID).Items.Item("cTypeDoc").Specific

            ' "F"acture, "L"ivraison ou "C"ommande
            Select Case ComboBox.Selected.Value

                ' Facture
                Case "F"
                    ObjectCodeSeries = SAPbobsCOM.BoObjectTypes.oInvoices
                Case "L"
                    ObjectCodeSeries = SAPbobsCOM.BoObjectTypes.oDeliveryNotes
                Case "C"
                    ObjectCodeSeries = SAPbobsCOM.BoObjectTypes.oOrders

            End Select

            SQLQuery = "SELECT Series, SeriesName " & _
                       "FROM NNM1 " & _
                       "WHERE ObjectCode=" & ObjectCodeSeries.ToString()

            oRS = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRS.DoQuery(SQLQuery)

            ComboBox = SBOforms.Item(pFormUID).Items.Item("cSouche").Specific

            ' Removing index 0 until the list is empty drops the previous document type's series.
            While ComboBox.ValidValues.Count > 0
                ComboBox.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End While

            ' Added first, so this entry sits at index 0, which the later select uses as the
            ' default.
            ComboBox.ValidValues.Add("0", "(souche par défaut)")
            While Not oRS.EoF
                ComboBox.ValidValues.Add(oRS.Fields.Item("Series").Value.ToString(), oRS.Fields.Item("SeriesName").Value.ToString())
                oRS.MoveNext()
            End While

            If Not pConserveSelect Then
                ComboBox.Select(0, BoSearchKey.psk_Index)
            End If


        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : frmAssistantMiseEnService_cTypeDoc_Select : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

End Module
