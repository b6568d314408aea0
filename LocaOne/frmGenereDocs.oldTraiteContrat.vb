' Fills the form's "Matrix" grid with one row for each billing period of a rental contract that no
' sales document (and, when "oPreenr" is selected, no draft) covers yet, and in generation mode
' also creates the document for each row. It first finds where unbilled periods start, using the
' latest period end already billed and the latest event of nature 4. It then caps the end of the
' range with the form's date fields, the contract end and the termination date. A backward loop
' fills earlier gaps, then a forward loop lists periods from that start to the capped end.
Imports LorriNo
Imports ObsaTix.Objets
Imports IXVINOR_Waiter.Waiter
Imports SAPbouiCOM
Imports SAPbobsCOM


Partial Module frmGenereDocs
    ''' <summary>
    ''' AlerteMsg is passed by reference and only appended to, so one caller can collect alerts over
    ''' many contracts. TbContrats must sit on this contract's row, because its "Code" field and the
    ''' row itself are read here and by GenereDoc.
    ''' </summary>
    Sub oldTraiteContrat(ByVal pFormUID As String, ByVal pContractID As String, ByVal pCstmrCode As String, ByVal pCstmrName As String, ByVal pInstallationLocation As String, ByVal pDescriptio As String, ByVal pTypeDoc As String, ByVal pStartDate As Date, ByVal pEndDate As Date, ByVal pTermDate As Date, ByVal pFrequQte As Double, ByVal pFrequUnite As String, ByVal pJourGen As Integer, ByVal pNumDevis As String, ByVal pTermEchu As Boolean, Optional ByVal pPrevisu As Boolean = True, Optional ByVal TbContrats As Recordset = Nothing, Optional ByVal AlerteDate As Date = #1/1/1899#, Optional ByVal AlerteTxt As String = "", Optional ByRef AlerteMsg As String = Nothing)
        Dim iJour, iCol As Integer
        Dim vDd, vDf, vDe, vDeSR, vDfSR As Date
        Dim vSQL, vTitre, vTable As String
        Dim vDebContrat As Object
        Dim oMatrix As Matrix
        Dim oEditText As EditText
        Dim oCheckbox As SAPbouiCOM.CheckBox
        Dim oTb As Recordset

        ' One recordset serves every query below and is released at the end of the routine.
        oTb = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

        ' A zero frequency would leave the period dates unchanged at each step, so neither loop
        ' would ever end.
        If pFrequQte = 0 Then Throw New Exception("Fréquence non définie")

        oMatrix = SBOforms.Item(pFormUID).Items.Item("Matrix").Specific

        ' Any type code other than C or L is treated as an invoice.
        Select Case pTypeDoc
            Case "C"
                vTitre = "Commande"
                vTable = "ORDR"
            Case "L"
                vTitre = "Livraison"
                vTable = "ODLN"
            Case Else
                vTitre = "Facture"
                vTable = "OINV"
        End Select
        vSQL = "SELECT MAX(U_IXVINOR_FinPer) as FinDernier FROM " & vTable & " WHERE U_IXVINOR_ContractID='" & Replace(pContractID, "'", "''") & "'"
        If CType(SBOforms.Item(pFormUID).Items.Item("oPreenr").Specific, OptionBtn).Selected = True Then
            ' With drafts included, the outer MAX takes the later of the document and draft period
            ' ends.
            vSQL = " SELECT MAX(FinDernier) FROM (" & vSQL & " UNION ALL SELECT MAX(U_IXVINOR_FinPer) as FinDernier FROM ODRF WHERE U_IXVINOR_ContractID='" & Replace(pContractID, "'", "''") & "')v"
        End If
        oTb.DoQuery(vSQL)
        vDd = oTb.Fields.Item(0).Value
        ' A result before 1900 is taken to mean no prior document, so the contract start is used.
        ' Otherwise billing resumes the day after the last billed end, e.g. 31/03 gives 01/04.
        If vDd < CDate("01/01/1900") Then
            vDd = pStartDate
        Else
            vDd = DateAdd(DateInterval.Day, 1, oTb.Fields.Item(0).Value)
        End If
        ' Kept unchanged as the contract start, because vDd moves and the arrears test below needs
        ' the original value.
        vDebContrat = pStartDate
        ' If an event of nature 4 with U_Annule 'N' is dated later than the computed start, that
        ' date becomes the start instead.
        vSQL = "SELECT MAX(U_Date1) FROM [@IXVINOR_LocaOne_EvtCS] WHERE U_ContractID='" & Replace(pContractID.ToString, "'", "''") & "' AND U_Nature=4 AND U_Annule='N'"
        oTb.DoQuery(vSQL)
        If CDate(oTb.Fields.Item(0).Value) > vDd Then
            vDd = oTb.Fields.Item(0).Value
        End If

        'Date de fin
        If SBOTools.GetValEditText(pFormUID, "DateAu").Trim <> "" Then
            vDf = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "DateAu"))
        Else
            vDf = DateAdd(DateInterval.Month, 1, SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "DateDocAu")))
        End If
        If pEndDate < vDf Then
            vDf = pEndDate
        End If
        If pTermDate > CDate("01/01/1900") AndAlso pTermDate < vDf Then
            vDf = pTermDate
        End If

        ' An undated alert (date on or before 1900) is reported whenever there is a range to
        ' process. A dated alert is reported only if its date falls inside vDd..vDf. TbContrats
        ' must not be Nothing when AlerteTxt is filled.
        If AlerteTxt <> "" Then
            If AlerteDate <= #1/1/1900# AndAlso vDd <= vDf Then
                AlerteMsg += "Alerte sur le contrat " + TbContrats.Fields.Item("Code").Value + " : " + AlerteTxt + vbCrLf
            End If
            If AlerteDate >= vDd AndAlso AlerteDate <= vDf Then
                AlerteMsg += "Alerte sur le contrat " + TbContrats.Fields.Item("Code").Value + " pour le " + AlerteDate.ToShortDateString + " : " + AlerteTxt + vbCrLf
            End If
        End If

        ' The first backward period ends the day before vDd and starts one frequency earlier. For
        ' example, monthly with quantity 1 and vDd 01/04 gives 01/03 to 31/03. Unknown units count
        ' as months.
        vDfSR = vDd.AddDays(-1)
        Select Case pFrequUnite
            Case "J" : vDeSR = vDd.AddDays(-pFrequQte)
            Case "S" : vDeSR = vDd.AddDays(-pFrequQte * 7)
            Case "M" : vDeSR = vDd.AddMonths(-pFrequQte)
            Case "A" : vDeSR = vDd.AddYears(-pFrequQte)
            Case Else : vDeSR = vDd.AddMonths(-pFrequQte)
        End Select
        ' Column 3 receives the result of GenereDoc, so it is shown only in generation mode.
        If pPrevisu = False AndAlso Not TbContrats Is Nothing Then 'Mode génération
            CType(oMatrix.Columns.Item(3), Column).Width = 50
        Else 'Mode prévisu
            CType(oMatrix.Columns.Item(3), Column).Width = 0
        End If
        ' Walks back period by period while the start is not before DateDu or the contract start,
        ' and differs from the contract end.
        Do While vDeSR >= SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "DateDu")) AndAlso vDeSR >= pStartDate AndAlso vDeSR <> pEndDate
            ' A row is returned when a document already spans the whole period. EoF therefore
            ' means the period is an unbilled gap.
            vSQL = "Select 1 from " & vTable & " where U_IXVINOR_DebPer<='" & Date2SQL(vDeSR) & "' and U_IXVINOR_FinPer>='" & Date2SQL(vDfSR) & "' and U_IXVINOR_ContractID='" & Replace(pContractID, "'", "''") & "'"
            If CType(SBOforms.Item(pFormUID).Items.Item("oPreenr").Specific, OptionBtn).Selected = True Then
                vSQL &= " Union all Select 1 from ODRF  where U_IXVINOR_DebPer<='" & Date2SQL(vDeSR) & "' and U_IXVINOR_FinPer>='" & Date2SQL(vDfSR) & "' and U_IXVINOR_ContractID='" & Replace(pContractID, "'", "''") & "'"
            End If
            SBOTools.AddLog(vSQL, LogType.SQLORDER)
            oTb.DoQuery(vSQL)
            If oTb.EoF = True Then
                'Date de génération du doc
                vDe = vDeSR
                ' The document date is day pJourGen of the period's month, or of the next month if
                ' the start is past that day. Example: start 15/03 with day 10 gives 15/04, then
                ' 10/04. If that day does not exist, the last day of the intended month is used:
                ' start 01/04 with day 31 gives 01/05, then back one day to 30/04.
                iJour = pJourGen
                If vDe.Day > iJour Then
                    vDe = vDe.AddMonths(1)
                End If
                vDe = vDe.AddDays(iJour - vDe.Day)
                If vDe.Day < iJour Then
                    vDe = vDe.AddDays(-vDe.Day)
                End If
                ' Billing in arrears dates the document on the period end.
                If pTermEchu = True Then vDe = vDfSR
                ' Rows billed in arrears are kept only if the period end is after the contract
                ' start and before the end bound. Every row's document date must lie within
                ' DateDocDu..DateDocAu, where those fields are filled.
                If ((pTermEchu = True AndAlso vDebContrat < vDfSR AndAlso vDfSR < vDf) Or pTermEchu = False) AndAlso ((SBOTools.GetValEditText(pFormUID, "DateDocDu") = "" OrElse vDe >= SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "DateDocDu"))) And (SBOTools.GetValEditText(pFormUID, "DateDocAu") = "" OrElse vDe <= SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "DateDocAu")))) Then

                    'Ok, on ajoute une ligne
                    SBOforms.Item(pFormUID).Freeze(True)
                    ' Column layout: 1 is the checkbox, 2 the contract, 3 the generated document,
                    ' then 4 to 12 are customer code, name, location, title, document date, period
                    ' start, period end, description and quote number.
                    oMatrix.AddRow(1)
                    iCol = 1
                    CType(oMatrix.Columns.Item(iCol).Cells.Item(oMatrix.RowCount).Specific, SAPbouiCOM.CheckBox).Checked = True
                    iCol += 1
                    oEditText = oMatrix.Columns.Item(iCol).Cells.Item(oMatrix.RowCount).Specific
                    oEditText.Value = pContractID

                    iCol += 2
                    oEditText = oMatrix.Columns.Item(iCol).Cells.Item(oMatrix.RowCount).Specific
                    oEditText.Value = pCstmrCode

                    iCol += 1
                    oEditText = oMatrix.Columns.Item(iCol).Cells.Item(oMatrix.RowCount).Specific
                    oEditText.Value = pCstmrName

                    iCol += 1
                    oEditText = oMatrix.Columns.Item(iCol).Cells.Item(oMatrix.RowCount).Specific
                    oEditText.Value = pInstallationLocation

                    iCol += 1
                    oEditText = oMatrix.Columns.Item(iCol).Cells.Item(oMatrix.RowCount).Specific
                    oEditText.Value = vTitre

                    iCol += 1
                    oEditText = oMatrix.Columns.Item(iCol).Cells.Item(oMatrix.RowCount).Specific
                    oEditText.Value = vDe.ToShortDateString

                    iCol += 1
                    oEditText = oMatrix.Columns.Item(iCol).Cells.Item(oMatrix.RowCount).Specific
                    oEditText.Value = vDeSR.ToShortDateString

                    iCol += 1
                    oEditText = oMatrix.Columns.Item(iCol).Cells.Item(oMatrix.RowCount).Specific
                    oEditText.Value = vDfSR.ToShortDateString

                    iCol += 1
                    oEditText = oMatrix.Columns.Item(iCol).Cells.Item(oMatrix.RowCount).Specific
                    oEditText.Value = pDescriptio

                    iCol += 1
                    oEditText = oMatrix.Columns.Item(iCol).Cells.Item(oMatrix.RowCount).Specific
                    oEditText.Value = pNumDevis
                    ' The form is unfrozen before GenereDoc runs, so the row is already displayed
                    ' while the document is created.
                    SBOforms.Item(pFormUID).Freeze(False)

                    'Si pPrevisu=Fallse alors c'est en mode génération
                    If pPrevisu = False AndAlso Not TbContrats Is Nothing Then 'Mode génération
                        iCol += 1
                        oEditText = oMatrix.Columns.Item(3).Cells.Item(oMatrix.RowCount).Specific
                        ' GenereDoc receives the period start and whether drafts are wanted. Its
                        ' return value is shown in column 3 of the new row.
                        oEditText.Value = GenereDoc(TbContrats, vDeSR, CType(SBOforms.Item(pFormUID).Items.Item("oPreenr").Specific, OptionBtn).Selected)
                    End If
                End If
            End If
            'Fréquence suivante
            vDfSR = vDeSR.AddDays(-1)
            Select Case pFrequUnite
                Case "J" : vDeSR = vDeSR.AddDays(-pFrequQte)
                Case "S" : vDeSR = vDeSR.AddDays(-pFrequQte * 7)
                Case "M" : vDeSR = vDeSR.AddMonths(-pFrequQte)
                Case "A" : vDeSR = vDeSR.AddYears(-pFrequQte)
                Case Else : vDeSR = vDeSR.AddMonths(-pFrequQte)
            End Select
        Loop

        '==========================================================
        'Ecriture du suivi si la première ligne de génération (vd) n'est pas terminée
        Do While vDd < vDf
            vDe = vDd
            iJour = pJourGen
            If vDe.Day > iJour Then
                vDe = vDe.AddMonths(1)
            End If
            vDe = vDe.AddDays(iJour - vDe.Day)
            If vDe.Day < iJour Then
                vDe = vDe.AddDays(-vDe.Day)
            End If

            ' Period end is the start plus one frequency minus a day, e.g. monthly from 01/04
            ' gives 30/04.
            Select Case pFrequUnite
                Case "J" : vDfSR = vDd.AddDays(pFrequQte)
                Case "S" : vDfSR = vDd.AddDays(pFrequQte * 7)
                Case "M" : vDfSR = vDd.AddMonths(pFrequQte)
                Case "A" : vDfSR = vDd.AddYears(pFrequQte)
                Case Else : vDfSR = vDd.AddMonths(pFrequQte)
            End Select
            vDfSR = vDfSR.AddDays(-1)
            If pTermEchu = True Then vDe = vDfSR
            ' Uses the same arrears and document-date filters as the backward loop, but here they
            ' are tested before the coverage query, so filtered periods cost no query.
            If ((pTermEchu = True AndAlso vDebContrat < vDfSR AndAlso vDfSR < vDf) Or pTermEchu = False) AndAlso ((SBOTools.GetValEditText(pFormUID, "DateDocDu") = "" OrElse vDe >= SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "DateDocDu"))) And (SBOTools.GetValEditText(pFormUID, "DateDocAu") = "" OrElse vDe <= SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "DateDocAu")))) Then

                vSQL = "Select 1 from " & vTable & " where U_IXVINOR_DebPer<='" & Date2SQL(vDd) & "' and U_IXVINOR_FinPer>='" & Date2SQL(vDfSR) & "' and U_IXVINOR_ContractID='" & Replace(pContractID, "'", "''") & "'"
                If CType(SBOforms.Item(pFormUID).Items.Item("oPreenr").Specific, OptionBtn).Selected = True Then
                    vSQL &= " Union all Select 1 from ODRF  where U_IXVINOR_DebPer<='" & Date2SQL(vDd) & "' and U_IXVINOR_FinPer>='" & Date2SQL(vDfSR) & "' and U_IXVINOR_ContractID='" & Replace(pContractID, "'", "''") & "'"
                End If
                SBOTools.AddLog(vSQL, LogType.SQLORDER)
                oTb.DoQuery(vSQL)
                If oTb.EoF = True Then
                    'Ok, on ajoute une ligne
                    SBOforms.Item(pFormUID).Freeze(True)
                    oMatrix.AddRow(1)
                    iCol = 1
                    oCheckbox = oMatrix.Columns.Item(iCol).Cells.Item(oMatrix.RowCount).Specific
                    oCheckbox.Checked = True
                    iCol += 1
                    oEditText = oMatrix.Columns.Item(iCol).Cells.Item(oMatrix.RowCount).Specific
                    oEditText.Value = pContractID

                    iCol += 2
                    oEditText = oMatrix.Columns.Item(iCol).Cells.Item(oMatrix.RowCount).Specific
                    oEditText.Value = pCstmrCode

                    iCol += 1
                    oEditText = oMatrix.Columns.Item(iCol).Cells.Item(oMatrix.RowCount).Specific
                    oEditText.Value = pCstmrName

                    iCol += 1
                    oEditText = oMatrix.Columns.Item(iCol).Cells.Item(oMatrix.RowCount).Specific
                    oEditText.Value = pInstallationLocation

                    iCol += 1
                    oEditText = oMatrix.Columns.Item(iCol).Cells.Item(oMatrix.RowCount).Specific
                    oEditText.Value = vTitre

                    iCol += 1
                    oEditText = oMatrix.Columns.Item(iCol).Cells.Item(oMatrix.RowCount).Specific
                    oEditText.Value = vDe.ToShortDateString

                    iCol += 1
                    oEditText = oMatrix.Columns.Item(iCol).Cells.Item(oMatrix.RowCount).Specific
                    oEditText.Value = vDd.ToShortDateString

                    iCol += 1
                    oEditText = oMatrix.Columns.Item(iCol).Cells.Item(oMatrix.RowCount).Specific
                    oEditText.Value = vDfSR.ToShortDateString

                    iCol += 1
                    oEditText = oMatrix.Columns.Item(iCol).Cells.Item(oMatrix.RowCount).Specific
                    oEditText.Value = pDescriptio

                    iCol += 1
                    oEditText = oMatrix.Columns.Item(iCol).Cells.Item(oMatrix.RowCount).Specific
                    oEditText.Value = pNumDevis

                    iCol += 1
                    SBOforms.Item(pFormUID).Freeze(False)
                    'Si pPrevisu=Fallse alors c'est en mode génération
                    If pPrevisu = False AndAlso Not TbContrats Is Nothing Then
                        iCol += 1
                        oEditText = oMatrix.Columns.Item(3).Cells.Item(oMatrix.RowCount).Specific
                        oEditText.Value = GenereDoc(TbContrats, vDd, CType(SBOforms.Item(pFormUID).Items.Item("oPreenr").Specific, OptionBtn).Selected)
                    End If
                End If
            End If

            ' The next period starts the day after this one ends, e.g. 30/04 gives 01/05.
            vDd = vDfSR.AddDays(1)
        Loop
        ' Releases the COM recordset explicitly instead of waiting for garbage collection.
        Runtime.InteropServices.Marshal.ReleaseComObject(oTb)
    End Sub
End Module
