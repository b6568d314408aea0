' Loads an existing service contract into the renewal assistant form and handles choose-from-list
' picks made on that form. The loader reads the contract number from the form, queries billed
' months, the contract header and its service-contract record, and writes the results into user
' data sources. After each value it calls the form's combo-select handlers so that dependent
' fields follow. The choose-from-list handler copies a picked customer, contract or article code
' into bound data sources, then refreshes bank details, the second tab or a line price. Both
' routines share module-level state such as the chosen customer code, and both report any
' exception on the status bar instead of raising it.
Imports System.Xml
Imports LocaOne.modLocaOne
Imports LorriNo
Imports SAPbobsCOM
Imports SAPbouiCOM
Partial Module frmAssistantRenouvellement


    ''' <summary>
    ''' Fills the form from the contract whose number is in NumContrat and does nothing when that
    ''' number is empty. Steps run in order: billed months, then the contract header, then the
    ''' service settings, and each combo-select handler is called only after the field it reads has
    ''' been set.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_LoadOldContrat(ByVal pFormUID As String)
        Dim ContratSilNo As String
        Dim oRecordSet As Recordset
        Dim oMatrix As Grid
        Try
            ContratSilNo = SBOTools.GetValDataSource(pFormUID, "NumContrat", True)
            If ContratSilNo.Length > 0 Then

                oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)


                ' Only the renewal form type computes billed months; every other form type resets
                ' DureeFact to zero.
                If SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssREND" Then
                    ' Invoice line quantities are netted against credit note line quantities,
                    ' matched by serial number, for item codes starting with FA (the form type is
                    ' already known here, so the IIf yields FA). For example, invoices of 12 and 3
                    ' with a credit of 2 give 13 for that equipment card. Coalesce gives 0 when
                    ' nothing was billed, and only the first grouped row is returned. Quotes in
                    ' the contract number are doubled so it stays a single SQL literal.
                    oRecordSet.DoQuery("SELECT TOP 1 CTR1.insID 'FE No', CTR1.internalSN 'No Série', CTR1.ItemName as 'Nom article', " &
        "coalesce(CONVERT(VARCHAR(10),CAST(SUM(V.Quantity) AS FLOAT)), 0) as 'Mois facturés', ISNULL([@IXVINOR_DealFE].Name,'') as 'Engagement' " & vbCrLf &
        "FROM CTR1  " & vbCrLf &
        "LEFT JOIN " & vbCrLf &
        " ( SELECT CTR1.InsID , INV1.Quantity FROM CTR1 INNER JOIN INV1 ON INV1.U_IXVINOR_SERIAL = CTR1.InternalSN  " & vbCrLf &
        "  WHERE INV1.ItemCode like('" & IIf(SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssRUPTE", "FE", "FA") & "%') and CTR1.contractid ='" & Replace(ContratSilNo, "'", "''") & "'" & vbCrLf &
        "  UNION ALL " & vbCrLf &
        "  SELECT CTR1.InsID , -RIN1.Quantity FROM CTR1 INNER JOIN RIN1 ON RIN1.U_IXVINOR_SERIAL = CTR1.InternalSN  " & vbCrLf &
        "  WHERE RIN1.ItemCode like('" & IIf(SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssRUPTE", "FE", "FA") & "%') AND  CTR1.contractid = '" & Replace(ContratSilNo, "'", "''") & "'" & vbCrLf &
        "  ) V ON V.InsID = CTR1.insID  " & vbCrLf &
        "LEFT JOIN OINS ON OINS.InsID=CTR1.insID " & vbCrLf &
        "LEFT JOIN [@IXVINOR_DealFE] ON [@IXVINOR_DealFE].Code=OINS.U_IXVINOR_Deal " & vbCrLf &
        "WHERE CTR1.contractid ='" & Replace(ContratSilNo, "'", "''") & "'" & vbCrLf &
        "GROUP BY CTR1.InsID, CTR1.internalSN, CTR1.ItemName, ISNULL([@IXVINOR_DealFE].Name,'') ")
                    ' When the contract has no equipment rows, DureeFact keeps its previous value.
                    If Not oRecordSet.EoF Then

                        ' Field 3 is the 'Mois facturés' text, converted to an integer before it
                        ' is stored.
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").ValueEx = CInt(oRecordSet.Fields.Item(3).Value).ToString
                    End If
                Else
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").ValueEx = "0"
                End If
                ' When the renewal form's type combo is "C", the contract is taken from the
                ' gSelection grid and keeps its original start date; otherwise the new start is
                ' the day after the old end date. Because ContratSilNo is overwritten here, the
                ' later service-record query also uses the grid contract.
                If SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssREND" And CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value = "C" Then

                    oMatrix = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
                    ' Column 0 of the grid's data table holds the contract id. At least one row
                    ' must be selected; if none is, the call throws and the catch reports it.
                    ContratSilNo = oMatrix.DataTable.GetValue(0, oMatrix.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder))
                    oRecordSet.DoQuery("Select OCTR.*, OCTR.StartDate as NewStartDate, T2.U_NumDevis from OCTR Inner Join [@IXVINOR_ContratService] T2 on OCTR.ContractId=T2.Code where OCTR.contractID='" & Replace(ContratSilNo, "'", "''") & "'")
                Else
                    oRecordSet.DoQuery("Select OCTR.*, DateAdd(dd, 1, OCTR.EndDate) as NewStartDate, T2.U_NumDevis from OCTR Inner Join [@IXVINOR_ContratService] T2 on OCTR.ContractId=T2.Code where OCTR.contractID='" & Replace(ContratSilNo, "'", "''") & "'")
                End If
                ' Nothing is filled when the contract has no service record, because the inner
                ' join drops the row.
                If Not oRecordSet.EoF Then
                    With oRecordSet.Fields
                        frmAssistantRenouvellement_CardCode = .Item("CstMrCode").Value
                        SBOTools.SetValDataSource(pFormUID, "Remarques", .Item("Remarks2").Value, True)
                        ' Date data sources take yyyyMMdd text.
                        SBOTools.SetValDataSource(pFormUID, "DateMES", Format(.Item("NewStartDate").Value, "yyyyMMdd"), True)
                        SBOTools.SetValDataSource(pFormUID, "ModeleCon", .Item("Cntrctmplt").Value, True)
                        ' Called after ModeleCon is set so that the template handler sees the new
                        ' value.
                        Call frmAssistantRenouvellement_cModeleCon_ComboSelect(pFormUID)
                        SBOTools.SetValDataSource(pFormUID, "TermEchu", .Item("U_IXVINOR_TermEchu").Value, True)
                        SBOTools.SetValDataSource(pFormUID, "Owner", .Item("Owner").Value, True)
                        frmAssistantRenouvellement_AncienSuiviRen = .Item("U_IXVINOR_SUIVIREN").Value.ToString
                        ' The bank choices are reloaded for the contract's customer before the RIB
                        ' combo handler runs.
                        LoadCustomerRIB(pFormUID, "cRIB", .Item("CstMrCode").Value)
                        Call frmAssistantRenouvellement_cRIB_ComboSelect(pFormUID)
                        ' The address is filled from the quote number linked to the contract.
                        Call frmAssistantRenouvellement_RenseigneAdresse(.Item("U_NumDevis").Value.ToString, pFormUID, Nothing)
                    End With
                End If
                ' Billing frequency, document type and generation day come from the service record
                ' keyed by the contract number.
                oRecordSet.DoQuery("Select * from [@IXVINOR_CONTRATSERVICE] where code='" & Replace(ContratSilNo, "'", "''") & "'")
                If Not oRecordSet.EoF Then
                    With oRecordSet.Fields
                        SBOTools.SetValDataSource(pFormUID, "FrequQte", .Item("U_FrequQte").Value, True)
                        SBOTools.SetValDataSource(pFormUID, "FrequUnit", .Item("U_FrequUnite").Value, True)
                        SBOTools.SetValDataSource(pFormUID, "TypeDoc", .Item("U_TypeDoc").Value, True)
                        SBOTools.SetValDataSource(pFormUID, "JourGen", .Item("U_JourGen").Value, True)
                        ' The series is passed in directly because it depends on the document type
                        ' that was just set.
                        Call frmAssistantRenouvellement_cTypeDoc_Select(pFormUID, True, .Item("U_Souche").Value)
                    End With
                End If
            End If
        Catch ex As Exception
            ' An error stops the load, and fields set before the failure keep their values.
            SBOTools.StatusBarSetText("LocaOne : frmAssistantRenouvellement_LoadOldContrat : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error)
        End Try
    End Sub
    ''' <summary>
    ''' Handles choose-from-list results for edit fields and for matrix cells. Events with an empty
    ''' item UID are ignored.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_ChooseFromList(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pbubbleevent As Boolean)
        Dim oCFLEvento As IChooseFromListEvent
        Dim oEdit As EditText
        Dim dPrix As Double
        Try
            If pEvent.ItemUID <> "" Then
                If SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Type = BoFormItemTypes.it_EDIT Then
                    oCFLEvento = pEvent
                    oEdit = SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific

                    ' The button is enabled, and the bound value is cleared before a selection is
                    ' read. A cancelled pick keeps the field, and the button stays enabled only if
                    ' the field holds a value.
                    SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = True
                    If Not oCFLEvento.SelectedObjects Is Nothing Then
                        ' The bound value is cleared first, so a pick that fails below leaves the
                        ' field empty rather than stale.
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(oEdit.DataBind.Alias).Value = ""

                        If pEvent.ItemUID = "tCardCode" Then
                            ' Column 0 of the first selected row is the code and column 1 is the
                            ' name; any further selected rows are ignored.
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(oEdit.DataBind.Alias).Value = oCFLEvento.SelectedObjects.GetValue(0, 0).ToString
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("NomClient").Value = oCFLEvento.SelectedObjects.GetValue(1, 0).ToString
                            ' Stored in the module-level CardCode, which the loader also sets from
                            ' a contract.
                            frmAssistantRenouvellement_CardCode = oCFLEvento.SelectedObjects.GetValue(0, 0).ToString
                            LoadCustomerRIB(pFormUID, "cRIB", frmAssistantRenouvellement_CardCode)
                            frmAssistantRenouvellement_cRIB_ComboSelect(pFormUID)
                        Else
                            ' The value comes from the column named by the edit's
                            ' ChooseFromListAlias.
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(oEdit.DataBind.Alias).Value = oCFLEvento.SelectedObjects.GetValue(oEdit.ChooseFromListAlias, 0).ToString
                            If pEvent.ItemUID = "tContrat" Then
                                ' Picking a contract reloads the second tab.
                                frmAssistantRenouvellement_LoadTab2(pFormUID, False)
                            End If
                        End If
                    Else
                        SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = (SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(oEdit.DataBind.Alias).Value <> "")
                    End If
                ElseIf SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Type = BoFormItemTypes.it_MATRIX Then
                    oCFLEvento = pEvent
                    If Not oCFLEvento.SelectedObjects Is Nothing Then
                        ' Each of the three column checks handles one article column and writes
                        ' its price to the paired price column on the same row. At most one of
                        ' them matches a given event.
                        If CType(CType(SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, SAPbouiCOM.Matrix).Columns.Item(pEvent.ColUID), SAPbouiCOM.Column).UniqueID = "ArticleLoc" Then
                            oEdit = CType(CType(SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, SAPbouiCOM.Matrix).Columns.Item(pEvent.ColUID), SAPbouiCOM.Column).Cells.Item(pEvent.Row).Specific
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ArticleLoc").ValueEx = oCFLEvento.SelectedObjects.GetValue(0, 0).ToString
                            ' The price is looked up for the customer currently in tCardCode, then
                            ' written as text through SBOStr.
                            dPrix = CDbl(SBOTools.GetItemPrice(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ArticleLoc").Value, SBOTools.GetValEditText(pFormUID, "tCardCode"), 0.0, Nothing))
                            SBOTools.SetValEditText(pFormUID, pEvent.ItemUID, "PrixLoc", pEvent.Row, SBOTools.SBOStr(dPrix), True, 0)
                            ' Writing into the cell may throw. The failure is ignored, because the
                            ' data source and the price are already set.
                            Try
                                oEdit.Value = oCFLEvento.SelectedObjects.GetValue(0, 0).ToString
                            Catch ex As Exception
                            End Try    '--- Pour forcer la valeur 000 à 00000
                        End If
                        If CType(CType(SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, SAPbouiCOM.Matrix).Columns.Item(pEvent.ColUID), SAPbouiCOM.Column).UniqueID = "ArticleEnt" Then
                            oEdit = CType(CType(SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, SAPbouiCOM.Matrix).Columns.Item(pEvent.ColUID), SAPbouiCOM.Column).Cells.Item(pEvent.Row).Specific
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ArticleEnt").ValueEx = oCFLEvento.SelectedObjects.GetValue(0, 0).ToString
                            dPrix = CDbl(SBOTools.GetItemPrice(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ArticleEnt").Value, SBOTools.GetValEditText(pFormUID, "tCardCode"), 0.0, Nothing))
                            SBOTools.SetValEditText(pFormUID, pEvent.ItemUID, "PrixEnt", pEvent.Row, SBOTools.SBOStr(dPrix), True, 0)
                            Try
                                oEdit.Value = oCFLEvento.SelectedObjects.GetValue(0, 0).ToString
                            Catch ex As Exception
                            End Try    '--- Pour forcer la valeur 000 à 00000
                        End If
                        If CType(CType(SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, SAPbouiCOM.Matrix).Columns.Item(pEvent.ColUID), SAPbouiCOM.Column).UniqueID = "ArticleRac" Then
                            oEdit = CType(CType(SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, SAPbouiCOM.Matrix).Columns.Item(pEvent.ColUID), SAPbouiCOM.Column).Cells.Item(pEvent.Row).Specific
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ArticleRac").ValueEx = oCFLEvento.SelectedObjects.GetValue(0, 0).ToString
                            dPrix = CDbl(SBOTools.GetItemPrice(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ArticleRac").Value, SBOTools.GetValEditText(pFormUID, "tCardCode"), 0.0, Nothing))
                            SBOTools.SetValEditText(pFormUID, pEvent.ItemUID, "PrixRac", pEvent.Row, SBOTools.SBOStr(dPrix), True, 0)
                            Try
                                oEdit.Value = oCFLEvento.SelectedObjects.GetValue(0, 0).ToString
                            Catch ex As Exception
                            End Try    '--- Pour forcer la valeur 000 à 00000
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure is reported on the status bar, and the event is not cancelled.
            SBOTools.StatusBarSetText("LocaOne : frmAssistantRenouvellement_ChooseFromList : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error)
        End Try
    End Sub
End Module
