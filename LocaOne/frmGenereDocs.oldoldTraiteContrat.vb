' Lists, for one service contract, the billing periods that still lack a sales document and adds
' one selection row per period to the form's matrix. It can also generate each document as its row
' is added. The latest period start already billed (orders, deliveries or invoices, plus drafts
' when the pre-entry option is selected) sets where new periods begin. A first loop walks backward
' from there to fill gaps down to the form's "DateDu" date, and a second walks forward up to a
' computed upper date. Both loops use the same frequency step, the same document-date rule and the
' same document-date window from the form.
Imports LorriNo
Imports ObsaTix.Objets

Partial Module frmGenereDocs


#Region "oldoldTraitecontrat"
    ''' <summary>
    ''' pTypeDoc picks the document table, pFrequQte and pFrequUnite give the period length, and
    ''' pJourGen is the day of month for the document date. pTermEchu places the document date at
    ''' the period end instead. Documents are generated only when pPrevisu is False and TbContrats
    ''' is given, and AlerteMsg collects alert lines across calls.
    ''' </summary>
    Sub oldoldTraiteContrat(pFormUID As String,
                          pContractID As String,
                          pCstmrCode As String,
                          pCstmrName As String,
                          pInstallationLocation As String,
                          pDescriptio As String,
                          pTypeDoc As String,
                          pStartDate As Date,
                          pEndDate As Date,
                          pTermDate As Date,
                          pFrequQte As Double,
                          pFrequUnite As String,
                          pJourGen As Integer,
                          pNumDevis As String,
                          pTermEchu As Boolean,
                          Optional pPrevisu As Boolean = True,
                          Optional TbContrats As SAPbobsCOM.Recordset = Nothing,
                          Optional AlerteDate As Date = #1899-01-01#,
                          Optional AlerteTxt As String = "",
                          Optional ByRef AlerteMsg As String = Nothing)
        ' One recordset serves every query in both loops and is released once at the end.
        Dim TbTmp As SAPbobsCOM.Recordset
        Dim ctrl As Integer
        Dim JourGen As Integer
        Dim TbDoc As String
        Dim StrReq As String
        Dim DebFromautlPerDay As DateTime
        Dim FinFromcurrPerDay As DateTime
        Dim currPerDay As DateTime
        Dim LastProdDateNMoinsUn As DateTime
        Dim TxtTypeDoc As String
        Dim chkSelection As SAPbouiCOM.CheckBox
        Dim txtValeur As SAPbouiCOM.EditText
        Dim oMatrix As SAPbouiCOM.Matrix

        Dim DateToMax As DateTime
        ' Holds the contract start date; arrears rows are kept only for periods ending after it.
        Dim LastDateEndCurPer As Object

        TbTmp = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oMatrix = CType(SBOforms.Item(pFormUID).Items().Item("Matrix").Specific, SAPbouiCOM.Matrix)

        'on applique les filtres
        Select Case pTypeDoc
            ' "C" maps to sales orders and "L" to deliveries; any other code, including empty,
            ' falls back to invoices.
            Case "C"
                TxtTypeDoc = "Commande"
                TbDoc = "ORDR"
            Case "L"
                TxtTypeDoc = "Livraison"
                TbDoc = "ODLN"
            Case Else
                TxtTypeDoc = "Facture"
                TbDoc = "OINV"
        End Select

        LastDateEndCurPer = pStartDate
        ' Latest period start already recorded on a document of the chosen type for this contract.
        StrReq = "SELECT MAX(U_IXVINOR_DebPer) as dernier FROM " & TbDoc & " WHERE U_IXVINOR_ContractID=" & pContractID

        '2)si on test avec les précommandes
        '----------------------------------
        If CType(SBOforms.Item(pFormUID).Items.Item("oPreenr").Specific, SAPbouiCOM.OptionBtn).Selected Then
            'requete 
            StrReq = " Select Max(Dernier) from (" & StrReq & " Union ALL SELECT MAX(U_IXVINOR_DebPer) as dernier FROM ODRF WHERE U_IXVINOR_ContractID=" & pContractID & ")v"
        End If
        TbTmp.DoQuery(StrReq)

        ' Converts the single MAX value into a date that anchors the start of the next period to
        ' bill.
        LastProdDateNMoinsUn = CType(TbTmp.Fields.Item(0).Value, Date)

        ' A date before 1900 means no document was found, so billing starts at the contract start
        ' date itself.
        If LastProdDateNMoinsUn < CDate("01/01/1900") Then
            LastProdDateNMoinsUn = CDate(LastDateEndCurPer)
        Else
            ' Otherwise the next period begins one step after the last billed start, e.g. "M" with
            ' 1 turns 2024-03-01 into 2024-04-01. An unknown unit steps in months.
            Select Case pFrequUnite
                Case "J" : LastProdDateNMoinsUn = LastProdDateNMoinsUn.AddDays(pFrequQte)
                Case "S" : LastProdDateNMoinsUn = LastProdDateNMoinsUn.AddDays(pFrequQte * 7)
                Case "M" : LastProdDateNMoinsUn = LastProdDateNMoinsUn.AddMonths(pFrequQte)
                Case "A" : LastProdDateNMoinsUn = LastProdDateNMoinsUn.AddYears(pFrequQte)
                Case Else : LastProdDateNMoinsUn = LastProdDateNMoinsUn.AddMonths(pFrequQte)
            End Select
        End If


        ' Skips whole periods until the start reaches the form's "DateDu" date, e.g. monthly from
        ' 2024-04-01 with "DateDu" 2024-06-10 stops at 2024-07-01.
        While LastProdDateNMoinsUn < SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "DateDu"))
            Select Case pFrequUnite
                Case "J" : LastProdDateNMoinsUn = LastProdDateNMoinsUn.AddDays(pFrequQte)
                Case "S" : LastProdDateNMoinsUn = LastProdDateNMoinsUn.AddDays(pFrequQte * 7)
                Case "M" : LastProdDateNMoinsUn = LastProdDateNMoinsUn.AddMonths(pFrequQte)
                Case "A" : LastProdDateNMoinsUn = LastProdDateNMoinsUn.AddYears(pFrequQte)
                Case Else : LastProdDateNMoinsUn = LastProdDateNMoinsUn.AddMonths(pFrequQte)
            End Select
        End While

        ' Without a "DateAu" value, the upper bound is one month past the "DateDocAu"
        ' document-date limit.
        If SBOTools.GetValEditText(pFormUID, "DateAu").Trim <> "" Then DateToMax = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "DateAu")) Else DateToMax = DateAdd(DateInterval.Month, 1, SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "DateDocAu")))
        ' The upper bound never passes the contract end date.
        If pEndDate < DateToMax Then DateToMax = pEndDate
        ' A termination date later than 1900 counts as set and can lower the bound further.
        If pTermDate > "01/01/1900" AndAlso pTermDate < DateToMax Then DateToMax = pTermDate

        '****** BUG V 3.7.2 ******
        If AlerteTxt <> "" Then
            ' Reads "Code" from TbContrats, so TbContrats must be supplied whenever AlerteTxt is
            ' not empty. An undated alert is reported when at least one forward period starts
            ' within the bound.
            If AlerteDate <= #1900-01-01# AndAlso LastProdDateNMoinsUn <= DateToMax Then
                AlerteMsg += "Alerte sur le contrat " + TbContrats.Fields.Item("Code").Value + " : " + AlerteTxt + vbCrLf
            End If
            ' A dated alert is reported only when its date falls between the next period start and
            ' the upper bound.
            If AlerteDate >= LastProdDateNMoinsUn AndAlso AlerteDate <= DateToMax Then
                AlerteMsg += "Alerte sur le contrat " + TbContrats.Fields.Item("Code").Value + " pour le " + AlerteDate.ToShortDateString + " : " + AlerteTxt + vbCrLf
            End If
        End If

        ' Sets up the period just before the anchor: it ends the day before the anchor and starts
        ' one step earlier.
        finFromcurrPerDay = LastProdDateNMoinsUn.AddDays(-1)
        Select Case pFrequUnite
            Case "J" : debFromautlPerDay = LastProdDateNMoinsUn.AddDays(-pFrequQte)
            Case "S" : debFromautlPerDay = LastProdDateNMoinsUn.AddDays(-pFrequQte * 7)
            Case "M" : debFromautlPerDay = LastProdDateNMoinsUn.AddMonths(-pFrequQte)
            Case "A" : debFromautlPerDay = LastProdDateNMoinsUn.AddYears(-pFrequQte)
            Case Else : debFromautlPerDay = LastProdDateNMoinsUn.AddMonths(-pFrequQte)
        End Select

        ' Column 3 receives the result of document generation, so it is shown only when documents
        ' are really generated.
        If pPrevisu = False AndAlso TbContrats IsNot Nothing Then
            oMatrix.Columns.Item(3).Width = 50
        Else
            oMatrix.Columns.Item(3).Width = 0
        End If

        ' Walks earlier periods while their start stays on or after both "DateDu" and the contract
        ' start.
        While debFromautlPerDay >= SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "DateDu")) AndAlso
          debFromautlPerDay >= pStartDate

            ' Stops when a period would start exactly on the contract end date.
            If (debFromautlPerDay = pEndDate) Then Exit While

            ' Finds any document whose recorded period covers the whole candidate period; quotes
            ' in the contract ID are doubled for SQL.
            strReq = "Select 1 from " & TbDoc & " where U_IXVINOR_DebPer<='" & Date2SQL(debFromautlPerDay, False, False) & "' and U_IXVINOR_FinPer>='" & Date2SQL(finFromcurrPerDay, False, False) & "' and U_IXVINOR_ContractID='" & Replace(pContractID, "'", "''") & "'"
            '*** Bug 20130923_0001
            If CType(SBOforms.Item(pFormUID).Items.Item("oPreenr").Specific, SAPbouiCOM.OptionBtn).Selected Then
                StrReq = StrReq & " Union all Select 1 from ODRF  where U_IXVINOR_DebPer<='" & Date2SQL(debFromautlPerDay, False, False) & "' and U_IXVINOR_FinPer>='" & Date2SQL(finFromcurrPerDay, False, False) & "' and U_IXVINOR_ContractID='" & Replace(pContractID, "'", "''") & "'"
            End If
            SBOTools.AddLog(StrReq, 6)
            TbTmp.DoQuery(StrReq)

            ' A row is offered only for a period no document covers.
            If TbTmp.EoF Then
                currPerDay = debFromautlPerDay

                ' 2 Ou Moins
                JourGen = pJourGen
                ' If the period starts after the generation day, the document date moves to that
                ' day in the next month, e.g. start 2024-03-20 with day 5 gives 2024-04-05.
                If CDate(currPerDay).Day > JourGen Then currPerDay = currPerDay.AddMonths(1)

                currPerDay = currPerDay.AddDays(JourGen - currPerDay.Day)
                ' When the month is too short the day overflows into the next month, so this steps
                ' back to the month's last day. For example, start 2024-04-15 with day 31 gives
                ' 2024-05-01 and then 2024-04-30.
                If currPerDay.Day < JourGen Then currPerDay = currPerDay.AddDays(-currPerDay.Day)

                ' In arrears the document is dated on the last day of the period.
                If pTermEchu Then currPerDay = finFromcurrPerDay

                ' In arrears, the period must end after the contract start and before the upper
                ' bound; otherwise every uncovered period passes.
                If (pTermEchu AndAlso LastDateEndCurPer < finFromcurrPerDay AndAlso finFromcurrPerDay < DateToMax) Or Not pTermEchu Then

                    '20131218 / Gestion max
                    Dim txOK1, txOK2 As Integer
                    ' An empty "DateDocDu" or "DateDocAu" leaves that side of the document-date
                    ' window open.
                    If SBOTools.GetValEditText(pFormUID, "DateDocDu") <> "" _
                        AndAlso currPerDay < SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "DateDocDu")) Then
                        txOK1 = 0
                    Else
                        txOK1 = 1
                    End If

                    If SBOTools.GetValEditText(pFormUID, "DateDocAu") <> "" _
                        AndAlso currPerDay > SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "DateDocAu")) Then
                        txOK2 = 0
                    Else
                        txOK2 = 1
                    End If
                    '***

                    If (txOK1 And txOK2) <> 0 Then

                        ' Freezing stops the form from redrawing while each cell of the new row is
                        ' written; it is unfrozen before generation.
                        SBOforms.Item(pFormUID).Freeze(True)
                        oMatrix.AddRow(1, -1)

                        ' Cells are filled by column position: 1 selection, 2 contract, 4 customer
                        ' code, 5 name, 6 location, 7 type, 8 document date, 9 period start, 10
                        ' period end, 11 description, 12 quote. Column 3 is skipped.
                        ctrl = 1
                        chkSelection = CType(oMatrix.Columns.Item(ctrl).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.CheckBox)
                        chkSelection.Checked = True

                        ctrl += 1
                        txtValeur = CType(oMatrix.Columns.Item(ctrl).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.EditText)
                        txtValeur.Value = pContractID

                        ctrl += 2
                        txtValeur = CType(oMatrix.Columns.Item(ctrl).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.EditText)
                        txtValeur.Value = pCstmrCode

                        ctrl += 1
                        txtValeur = CType(oMatrix.Columns.Item(ctrl).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.EditText)
                        txtValeur.Value = pCstmrName

                        ctrl += 1
                        txtValeur = CType(oMatrix.Columns.Item(ctrl).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.EditText)
                        txtValeur.Value = pInstallationLocation


                        ctrl += 1
                        txtValeur = CType(oMatrix.Columns.Item(ctrl).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.EditText)
                        txtValeur.Value = TxtTypeDoc

                        ctrl += 1
                        txtValeur = CType(oMatrix.Columns.Item(ctrl).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.EditText)
                        txtValeur.Value = currPerDay.ToShortDateString

                        ctrl += 1
                        txtValeur = CType(oMatrix.Columns.Item(ctrl).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.EditText)
                        txtValeur.Value = debFromautlPerDay.ToShortDateString

                        ctrl += 1
                        txtValeur = CType(oMatrix.Columns.Item(ctrl).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.EditText)
                        txtValeur.Value = finFromcurrPerDay.ToShortDateString

                        ctrl += 1
                        txtValeur = CType(oMatrix.Columns.Item(ctrl).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.EditText)
                        txtValeur.Value = pDescriptio

                        ctrl += 1
                        txtValeur = CType(oMatrix.Columns.Item(ctrl).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.EditText)
                        txtValeur.Value = pNumDevis

                        SBOforms.Item(pFormUID).Freeze(False)

                        ' Generates the document for this period start and writes the returned
                        ' value into column 3 of the same row.
                        If pPrevisu = False AndAlso TbContrats IsNot Nothing Then

                            ctrl += 1
                            txtValeur = CType(oMatrix.Columns.Item(3).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.EditText)
                            txtValeur.Value = GenereDoc(TbContrats, debFromautlPerDay, CType(SBOforms.Item(pFormUID).Items.Item("oPreenr").Specific, SAPbouiCOM.OptionBtn).Selected)
                        End If
                    End If
                End If
            End If

            ' Steps back one whole period: the new end is the day before the current start.
            finFromcurrPerDay = debFromautlPerDay.AddDays(-1)

            Select Case pFrequUnite
                Case "J" : debFromautlPerDay = debFromautlPerDay.AddDays(-pFrequQte)
                Case "S" : debFromautlPerDay = debFromautlPerDay.AddDays(-pFrequQte * 7)
                Case "M" : debFromautlPerDay = debFromautlPerDay.AddMonths(-pFrequQte)
                Case "A" : debFromautlPerDay = debFromautlPerDay.AddYears(-pFrequQte)
                Case Else : debFromautlPerDay = debFromautlPerDay.AddMonths(-pFrequQte)
            End Select

        End While

        ' Offers periods from the anchor forward until a period start reaches the upper bound.
        ' Each pass moves the anchor to the day after the period end, which is one step later.
        While LastProdDateNMoinsUn < DateToMax

            'Debut Ajout 16/10/2008: 
            currPerDay = LastProdDateNMoinsUn

            JourGen = pJourGen
            If CDate(currPerDay).Day > JourGen Then currPerDay = currPerDay.AddMonths(1)

            currPerDay = currPerDay.AddDays(JourGen - currPerDay.Day)
            If currPerDay.Day < JourGen Then currPerDay = currPerDay.AddDays(-currPerDay.Day)

            ' The period end is one step after its start, less one day, e.g. monthly from
            ' 2024-01-01 ends 2024-01-31.
            Select Case pFrequUnite
                Case "J" : finFromcurrPerDay = LastProdDateNMoinsUn.AddDays(pFrequQte)
                Case "S" : finFromcurrPerDay = LastProdDateNMoinsUn.AddDays(pFrequQte * 7)
                Case "M" : finFromcurrPerDay = LastProdDateNMoinsUn.AddMonths(pFrequQte)
                Case "A" : finFromcurrPerDay = LastProdDateNMoinsUn.AddYears(pFrequQte)
                Case Else : finFromcurrPerDay = LastProdDateNMoinsUn.AddMonths(pFrequQte)
            End Select
            finFromcurrPerDay = finFromcurrPerDay.AddDays(-1)


            ' In arrears the document date is the period end, which is also what the window check
            ' below tests.
            If pTermEchu Then currPerDay = finFromcurrPerDay

            ' The same arrears and bound test as the backward loop, applied to the forward period.
            If (pTermEchu AndAlso LastDateEndCurPer < finFromcurrPerDay AndAlso finFromcurrPerDay < DateToMax) Or Not pTermEchu Then

                '20131218 / Gestion max
                Dim txOK1, txOK2 As Integer
                If SBOTools.GetValEditText(pFormUID, "DateDocDu") <> "" _
                    AndAlso currPerDay < SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "DateDocDu")) Then
                    txOK1 = 0
                Else
                    txOK1 = 1
                End If

                If SBOTools.GetValEditText(pFormUID, "DateDocAu") <> "" _
                    AndAlso currPerDay > SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "DateDocAu")) Then
                    txOK2 = 0
                Else
                    txOK2 = 1
                End If
                '***
                If (txOK1 And txOK2) <> 0 Then

                    ' Unlike the backward loop, the coverage query runs only after the document
                    ' date has passed the window.
                    strReq = "Select 1 from " & TbDoc & " where U_IXVINOR_DebPer<='" & Date2SQL(LastProdDateNMoinsUn, False, False) & "' and U_IXVINOR_FinPer>='" & Date2SQL(finFromcurrPerDay, False, False) & "' and U_IXVINOR_ContractID='" & Replace(pContractID, "'", "''") & "'"
                    '*** Bug 20130923_0001
                    If CType(SBOforms.Item(pFormUID).Items.Item("oPreenr").Specific, SAPbouiCOM.OptionBtn).Selected Then
                        StrReq = StrReq & " Union all Select 1 from ODRF  where U_IXVINOR_DebPer<='" & Date2SQL(LastProdDateNMoinsUn, False, False) & "' and U_IXVINOR_FinPer>='" & Date2SQL(finFromcurrPerDay, False, False) & "' and U_IXVINOR_ContractID='" & Replace(pContractID, "'", "''") & "'"
                    End If
                    SBOTools.AddLog(StrReq, 6)
                    TbTmp.DoQuery(StrReq)
                    ' No covering document was found, so the row is added with the anchor as the
                    ' period start.
                    If TbTmp.EoF Then

                        SBOforms.Item(pFormUID).Freeze(True)
                        oMatrix.AddRow(1, -1)

                        ctrl = 1
                        chkSelection = CType(oMatrix.Columns.Item(ctrl).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.CheckBox)
                        chkSelection.Checked = True

                        ctrl += 1
                        txtValeur = CType(oMatrix.Columns.Item(ctrl).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.EditText)
                        txtValeur.Value = pContractID

                        ctrl += 2
                        txtValeur = CType(oMatrix.Columns.Item(ctrl).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.EditText)
                        txtValeur.Value = pCstmrCode

                        ctrl += 1
                        txtValeur = CType(oMatrix.Columns.Item(ctrl).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.EditText)
                        txtValeur.Value = pCstmrName

                        ctrl += 1
                        txtValeur = CType(oMatrix.Columns.Item(ctrl).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.EditText)
                        txtValeur.Value = pInstallationLocation


                        ctrl += 1
                        txtValeur = CType(oMatrix.Columns.Item(ctrl).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.EditText)
                        txtValeur.Value = TxtTypeDoc

                        ctrl += 1
                        txtValeur = CType(oMatrix.Columns.Item(ctrl).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.EditText)
                        txtValeur.Value = currPerDay.ToShortDateString

                        ctrl += 1
                        txtValeur = CType(oMatrix.Columns.Item(ctrl).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.EditText)
                        txtValeur.Value = LastProdDateNMoinsUn.ToShortDateString

                        ctrl += 1
                        txtValeur = CType(oMatrix.Columns.Item(ctrl).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.EditText)
                        txtValeur.Value = finFromcurrPerDay.ToShortDateString

                        ctrl += 1
                        txtValeur = CType(oMatrix.Columns.Item(ctrl).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.EditText)
                        txtValeur.Value = pDescriptio

                        ctrl += 1
                        txtValeur = CType(oMatrix.Columns.Item(ctrl).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.EditText)
                        txtValeur.Value = pNumDevis

                        ctrl += 1
                        SBOforms.Item(pFormUID).Freeze(False)

                        ' Generation uses the forward period start, and the result lands in column
                        ' 3 of the row just added.
                        If pPrevisu = False AndAlso TbContrats IsNot Nothing Then

                            ctrl += 1
                            txtValeur = CType(oMatrix.Columns.Item(3).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.EditText)
                            txtValeur.Value = GenereDoc(TbContrats, LastProdDateNMoinsUn, CType(SBOforms.Item(pFormUID).Items.Item("oPreenr").Specific, SAPbouiCOM.OptionBtn).Selected)
                        End If
                    End If
                End If
            End If
            'Fin Ajout 16/10/2008:
            LastProdDateNMoinsUn = finFromcurrPerDay.AddDays(1)
        End While

        ' Frees the COM recordset so the DI API releases it without waiting for garbage
        ' collection.
        Runtime.InteropServices.Marshal.ReleaseComObject(TbTmp)
        TbTmp = Nothing
    End Sub
#End Region
End Module
