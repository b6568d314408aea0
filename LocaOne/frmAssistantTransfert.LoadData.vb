Imports ObsaTix
Imports ObsaTix.Objets
Imports LorriNo
Imports BelmeZo

Partial Module frmAssistantTransfert

    ''' <summary>
    ''' Charge les données à partir de la ligne cliquée dans la liste des fiches
    ''' </summary>
    ''' <param name="pFormUID">UID de la forme sur laquelle l'action est effectuée (sinon empty)</param>
    ''' <param name="rowNum">Numéro de ligne dans la liste des fiches</param>
    ''' <remarks>Utilisé pour charger un enregistrement cliqué dans la liste des fiche</remarks>
    Sub frmAssistantTransfert_LoadDataFromFE(ByVal pFormUID As String, rowNum As Integer)
        Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific
        ' Column 0 holds the key passed to GetByKey. If no card matches, nothing on the form
        ' changes.
        Dim strCodeFe As String = oGrid.DataTable.GetValue(0, rowNum)
        Dim strReq As String
        Dim oCusEqTest As SAPbobsCOM.CustomerEquipmentCards = Nothing
        Dim oRs As SAPbobsCOM.Recordset = Nothing
        Try
            oCusEqTest = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim myCombo As SAPbouiCOM.ComboBox = SBOforms.Item(pFormUID).Items.Item("cAgence").Specific

            If oCusEqTest.GetByKey(strCodeFe) Then
                ' Forms of type IXVINOR_FAssTRFW never receive customer, branch, market or quote
                ' from the clicked card; only other form types are filled.
                If SBOforms.Item(pFormUID).TypeEx <> "IXVINOR_FAssTRFW" Then
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode").ValueEx = oCusEqTest.CustomerCode
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CardName").ValueEx = oCusEqTest.CustomerName

                    frmAssistantTransfert_LoadAdresseLiv(pFormUID)

                    'Renseigner FRANCHISE 
                    Dim StrFranchise As String = oCusEqTest.UserFields.Fields.Item("U_IXVINOR_Agence").Value.ToString.Trim
                    If StrFranchise <> "" Then
                        Try
                            ' The stored branch is one of the combo's values. If it is not in the
                            ' list, the exception is swallowed and the previous selection stays.
                            myCombo.Select(StrFranchise, SAPbouiCOM.BoSearchKey.psk_ByValue)
                        Catch
                        End Try
                    End If


                    Dim Marche As String = oCusEqTest.UserFields.Fields.Item("U_MARCHE").Value.ToString.Trim
                    If Marche <> "" Then
                        Try
                            CType(SBOforms.Item(pFormUID).Items.Item("cMarche").Specific, SAPbouiCOM.ComboBox).Select(Marche, SAPbouiCOM.BoSearchKey.psk_ByValue)
                        Catch
                        End Try
                    End If

                    'On récupère le devis du contrat de location actif lié au numéro de série
                    strReq = "select t0.[U_NumDevis] as devis  from [@IXVINOR_CONTRATSERVICE] t0 left join OCTR T1 on T1.ContractId=t0.code left join CTR1 T2 on T2.ContractId=T1.ContractID where t2.internalSN='" & StrClean(oCusEqTest.InternalSerialNum) & "'  And T1.SrvcType='R' AND T1.Status='A' "
                    oRs.DoQuery(strReq)
                    If oRs.EoF = False Then
                        frmAssistantTransfert_RenseigneAdresse(oRs.Fields.Item("devis").Value.ToString, pFormUID, Nothing)
                    End If
                End If
            End If


        Catch ex As Exception
            ' Errors are only reported in the status bar, so fields written before the failure
            ' stay filled.
            LorriNo.SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_LoadDataFromFE : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        Finally
            If oRs IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
            If oCusEqTest IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(oCusEqTest)
        End Try
    End Sub

    ''' <summary>
    ''' Charge les données à partir de la ligne cliquée dans la liste des contrats
    ''' </summary>
    ''' <param name="pFormUID">UID de la forme sur laquelle l'action est effectuée (sinon empty)</param>
    ''' <param name="rowNum">Numéro de ligne dans la liste des contrats</param>
    ''' <remarks>Utilisé pour charger un enregistrement cliqué dans la liste des contrats</remarks>
    Sub frmAssistantTransfert_LoadDataFromCS(ByVal pFormUID As String, rowNum As Integer)
        Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific
        Dim strCodeDocEntry As String = oGrid.DataTable.GetValue(0, rowNum)
        Dim strReq As String
        Dim oCusEqTest As SAPbobsCOM.CustomerEquipmentCards = Nothing
        Dim oCs As SAPbobsCOM.ServiceContracts = Nothing
        Dim oRs As SAPbobsCOM.Recordset = Nothing
        Try
            oCusEqTest = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            oCs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim myCombo As SAPbouiCOM.ComboBox = SBOforms.Item(pFormUID).Items.Item("cAgence").Specific

            If oCs.GetByKey(strCodeDocEntry) Then
                If SBOforms.Item(pFormUID).TypeEx <> "IXVINOR_FAssTRFW" Then
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode").ValueEx = oCs.CustomerCode
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CardName").ValueEx = oCs.CustomerName

                    frmAssistantTransfert_LoadAdresseLiv(pFormUID)

                    ' This reads only the line the Lines cursor is on, so a single equipment card
                    ' supplies branch and market for the whole contract.
                    Dim strNumSerie As String = oCs.Lines.InternalSerialNum
                    oRs.DoQuery("select InsID FROM OINS where internalSN='" & StrClean(strNumSerie) & "'")
                    ' If no card matches the serial number, branch and market are left untouched,
                    ' but the quote below is still loaded.
                    If oRs.EoF = False AndAlso oCusEqTest.GetByKey(oRs.Fields.Item("InsID").Value.ToString) Then
                        'Renseigner FRANCHISE 
                        Dim StrFranchise As String = oCusEqTest.UserFields.Fields.Item("U_IXVINOR_Agence").Value.ToString.Trim
                        If StrFranchise <> "" Then
                            Try
                                myCombo.Select(StrFranchise, SAPbouiCOM.BoSearchKey.psk_ByValue)
                            Catch
                            End Try
                        End If
                        Dim Marche As String = oCusEqTest.UserFields.Fields.Item("U_MARCHE").Value.ToString.Trim
                        If Marche <> "" Then
                            Try
                                CType(SBOforms.Item(pFormUID).Items.Item("cMarche").Specific, SAPbouiCOM.ComboBox).Select(Marche, SAPbouiCOM.BoSearchKey.psk_ByValue)
                            Catch
                            End Try
                        End If
                    End If

                    'On récupère le devis rattaché au contrat
                    strReq = "select [U_NumDevis] as devis  from [@IXVINOR_CONTRATSERVICE] where code=" & strCodeDocEntry
                    oRs.DoQuery(strReq)
                    If oRs.EoF = False Then
                        frmAssistantTransfert_RenseigneAdresse(oRs.Fields.Item("devis").Value.ToString, pFormUID, Nothing)
                    End If
                End If
            End If


        Catch ex As Exception
            LorriNo.SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_LoadDataFromCS : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        Finally
            If oRs IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
            If oCs IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(oCs)
            If oCusEqTest IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(oCusEqTest)
        End Try
    End Sub



    ''' <summary>
    ''' Builds the summary text with one block per selected row, separated by a new line. Type E
    ''' reads equipment cards; any other type reads contracts. With no selection it returns an empty
    ''' string.
    ''' </summary>
    Function Renseigne_tInfos(pFormUID As String) As String
        Dim oForm As SAPbouiCOM.Form = SBOapp.Forms.Item(pFormUID)
        Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("gSelection").Specific

        Dim mySelRows As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows
        Dim nbrFE As Integer = mySelRows.Count
        Dim i As Integer = 0
        Dim response As String = ""
        Try

            Dim oTypeSelectionC As SAPbouiCOM.ComboBox = SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific


            While i < nbrFE
                If response <> String.Empty Then
                    response += vbNewLine
                End If
                If oTypeSelectionC.Selected.Value = "E" Then
                    ' The key goes through CInt, so a non-numeric key throws. The blocks built
                    ' before the error are still returned.
                    response += GetInfosFE(CInt(oGrid.DataTable.GetValue(0, mySelRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))))
                Else
                    response += GetInfosContrat(CInt(oGrid.DataTable.GetValue(0, mySelRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))))
                End If
                i += 1
            End While
            Return response
        Catch ex As Exception
            LorriNo.SBOTools.SetStatusBarMessage("LocaOne : Renseigne_tInfos : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Return response
        End Try
    End Function

    ''' <summary>
    ''' Scinde le contrat suivant code dans la liste C (prend l'élément sélectionné)
    ''' </summary>
    ''' <param name="pFormUID">UID de la forme sur laquelle l'action est effectuée (sinon empty)</param>
    ''' <returns>code du contrat dont l'utilisateur doit s'occuper</returns>
    Function frmAssistantTransfert_ScindeContrat(ByVal pFormUID As String) As String
        Dim acCodeC As New Collection
        Dim AcCodeNc As New Collection
        Dim strCodeC As String
        Dim i As Integer
        Try
            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
            Dim oItems As SAPbouiCOM.Items = oForm.Items
            Dim oGridC As SAPbouiCOM.Grid = oItems.Item("gSelection").Specific
            Dim oGridSc As SAPbouiCOM.Grid = oItems.Item("gSelFe").Specific

            Dim mySelRow As SAPbouiCOM.SelectedRows = oGridC.Rows.SelectedRows
            ' Only the first selected contract in selection order is split. GetDataTableRowIndex
            ' maps the grid row to its data table row. With no contract selected, Item(0) throws
            ' and an empty code is returned.
            strCodeC = CType(oGridC.DataTable.GetValue(0, oGridC.GetDataTableRowIndex(mySelRow.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))), String)

            ' Every equipment line lands in exactly one collection. Selected lines go to AcCodeNc,
            ' unselected ones to acCodeC, so a contract with 3 lines and 1 selected gives 2 and 1.
            For i = 0 To oGridSc.Rows.Count - 1
                If oGridSc.Rows.IsSelected(i) Then
                    AcCodeNc.Add(oGridSc.DataTable.GetValue(0, i))
                Else
                    acCodeC.Add(oGridSc.DataTable.GetValue(0, i))
                End If
            Next
            Return ScindeContrat(strCodeC, acCodeC, AcCodeNc)

        Catch ex As Exception
            LorriNo.SBOTools.SetStatusBarMessage("frmAssistantTransfert_ScindeContrat :" & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Return ""
        End Try
    End Function
End Module
