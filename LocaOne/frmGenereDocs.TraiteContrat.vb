' Builds the billing periods of one contract and adds one row per eligible period to the form's
' "Matrix", then builds alert text for the contract. Period bounds come from the form's date
' fields, the contract dates and the frequency, with NextPeriode giving each period's end. A
' period gets a row only if its due date falls inside the "DateDocDu"–"DateDocAu" window. When
' pPrevisu is False and a recordset is given, GenereDoc is also called for each row and its result
' is written into column 3. AlerteMsg is appended to and never cleared, so one string can gather
' alerts across contracts.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.Drawing
Imports System.Diagnostics
Imports System.Windows.Forms
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports LorriNo
Imports ObsaTix

Partial Module frmGenereDocs

#Region "TraiteDoc"

    ''' <summary>
    ''' Traitement de la période de génération sur le contrat
    ''' --> ajout de ligne dans la matrice composée de contrats
    ''' --> création des devis/cdes/bl/factures
    ''' </summary>
    Public Sub TraiteContrat(ByVal pFormUID As String, _
    ByVal pContractID As String, ByVal pCstmrCode As String, ByVal pCstmrName As String, _
    ByVal pInstallationLocation As String, ByVal pDescriptio As String, ByVal pTypeDoc As String, _
    ByVal pStartDate As DateTime, ByVal pEndDate As DateTime, ByVal pTermDate As DateTime, _
    ByVal pFrequQte As Double, ByVal pFrequUnite As String, ByVal pJourGen As Integer, _
    ByVal pNumDevis As String, ByVal pTermEchu As Boolean, _
    Optional ByVal pPrevisu As Boolean = True, Optional ByVal TbContrats As Recordset = Nothing, _
    Optional ByVal AlerteDate As Date = #01/01/1899#, _
    Optional ByVal AlerteTxt As String = "", Optional ByRef AlerteMsg As String = Nothing)

        Dim DateFact1 As Date, DateFact As Date, DateNextDoc As Date
        Dim j As Object, DateDu As Date
        Dim DateGen As Date
        Dim DateJourGenPrfc As Date
        Dim DateAuthorisePrfc As Date
        Dim PtAlerte As Boolean, PtInclus As Boolean
        Dim tmpColonne As Integer, tmpLigne As Integer
        Dim AlerteInTime As Boolean
        Dim DateEcheance As Date
        Dim AlerteMTS As Date
        Dim tmpBoolTST As String
        Dim NextPeriodeSoumi As Boolean = False

        Dim oMatrix As SAPbouiCOM.Matrix
        Dim sTypeDoc As String
        Dim oTblDoc As String
        Dim strDate1 As String, strDate2 As String

        ' An empty or "N" "cVerif" value leaves periods starting after the contract's existing
        ' documents; any other value starts them at pStartDate and skips the DateFact filter in
        ' the loop.
        tmpBoolTST = GetValDataSource(pFormUID, "cVerif", True)
        If tmpBoolTST = "" OrElse tmpBoolTST = "N" Then
            NextPeriodeSoumi = False
        Else
            NextPeriodeSoumi = True
        End If

        AlerteInTime = False
        PtAlerte = False
        PtInclus = False

        ' Starting before 1900, AlerteMTS puts no floor on the period start j while it keeps this
        ' value.
        AlerteMTS = #01/01/1899#

        ' Contrat ayant fait l'objet d'une MES annulée
        SBOTools.AddLog("TraiteContrat " & pContractID.ToString(), LogLevel.Trace)
        If Contrat_IsMiseEnServiceAnnulée(pContractID, AlerteMTS) Then Return

        ' A zero frequency is rejected here because the loop below could not move forward.
        If pFrequQte = 0 Then Throw New Exception("Fréquence non définie")

        oMatrix = SBOforms.Item(pFormUID).Items.Item("Matrix").Specific

        ' Any type other than "C" or "L" is treated as an invoice; the table name picks the
        ' documents used to find the next period start.
        Select Case pTypeDoc
            Case "C"
                sTypeDoc = "Commande"
                oTblDoc = "ORDR"
            Case "L"
                sTypeDoc = "Livraison"
                oTblDoc = "ODLN"
            Case Else
                sTypeDoc = "Facture"
                oTblDoc = "OINV"
        End Select

        DateDu = DStr2Date(GetValEditText(pFormUID, "DateDu"))
        DateFact1 = DStr2Date(GetValEditText(pFormUID, "DateAu"))
        DateFact = DStr2Date(GetValEditText(pFormUID, "DateDu"))

        strDate1 = GetValEditText(pFormUID, "DateDocDu")
        If strDate1 <> "" Then DateGen = DStr2Date(strDate1)

        ' With no "DateDu", the lower filter on period starts falls to one month before the first
        ' document date.
        If DateFact < #01/01/1900# AndAlso strDate1 <> "" Then DateFact = DateGen.AddMonths(-1)

        If GetValEditText(pFormUID, "DateAu").Trim <> "" Then
            DateNextDoc = DStr2Date(GetValEditText(pFormUID, "DateAu"))
        Else : DateNextDoc = #01/01/1899#
        End If

        strDate2 = GetValEditText(pFormUID, "DateDocAu")
        If strDate2 <> "" Then DateJourGenPrfc = DStr2Date(strDate2)

        ' With no "DateAu", the last allowed period end is derived from "DateDocAu" through
        ' NextPeriode.
        If DateNextDoc < #01/01/1900# Then
            DateNextDoc = NextPeriode(DateJourGenPrfc, pFrequUnite, pFrequQte)
        End If

        ' The last allowed period end is capped at the contract end date and, when set, at the
        ' termination date.
        If pEndDate < DateNextDoc Then DateNextDoc = pEndDate
        If pTermDate > #01/01/1900# AndAlso pTermDate < DateNextDoc Then DateNextDoc = pTermDate


        ' If "DateDocDu" is empty, DateGen keeps the Date default (year 1), so DateDu drops below
        ' 1900 and is reset to the first period start further down.
        If DateGen < DateDu OrElse DateDu <= #01/01/1900# Then DateDu = DateGen
        If DateJourGenPrfc > DateFact1 Then DateFact1 = DateJourGenPrfc

        If (NextPeriodeSoumi) Then
            j = pStartDate
        Else
            j = Contrat_GetNextPeriodeDateDeb(pContractID, oTblDoc, CType(SBOforms.Item(pFormUID).Items.Item("oPreenr").Specific, SAPbouiCOM.OptionBtn).Selected)
        End If
        'prendre la date donnée par l'utilisateur avant la prochaine périodicité
        If j < pStartDate Then j = pStartDate

        'Periodicité dans le passé
        If j < AlerteMTS Then j = AlerteMTS
        ' Contracts with fewer than two days left between the period start and pEndDate produce no
        ' rows and no alerts.
        If DateDiff(DateInterval.Day, CDate(j), pEndDate) < 2 Then
            Exit Sub
        End If

        If (DateDu > j OrElse DateDu <= #01/01/1900#) Then DateDu = CDate(j)

        ' Each period runs from j to the day before NextPeriode(j), so this is the end of the
        ' first period.
        DateAuthorisePrfc = NextPeriode(j, pFrequUnite, pFrequQte).AddDays(-1)

        ' Column 3 is shown only when documents are really generated; in preview it is hidden by
        ' width 0.
        If pPrevisu = False AndAlso Not TbContrats Is Nothing Then
            oMatrix.Columns.Item(3).Width = 50
        Else
            oMatrix.Columns.Item(3).Width = 0
        End If
        ' The loop ends at the first period whose end passes DateNextDoc, so a period cut short by
        ' the end dates is never listed.
        While (DateAuthorisePrfc <= DateNextDoc) 'nouveau 27-06-2016
            If (j >= DateFact OrElse NextPeriodeSoumi) Then
                If j >= AlerteMTS Then '-------------------------------------------02/10/2017----
                    If pTermEchu Then
                        'Si terme echu ---> date de fin d'échéancia aupplus tard
                        DateEcheance = DateAuthorisePrfc
                    Else
                        'Quand date de fin > date d'echéance --> prochaine échéance est au mois suivant
                        DateEcheance = CDate(j)
                        ' Non-arrears due date: pJourGen of j's month, or of the next month if j
                        ' is past that day, clamped to month end. For example, j=15/03 with
                        ' pJourGen 10 gives 15/04, then 10/04. j=05/02/2023 with pJourGen 30 gives
                        ' 02/03, then 28/02.
                        If DateEcheance.Day > pJourGen Then DateEcheance = DateEcheance.AddMonths(1)
                        DateEcheance = DateEcheance.AddDays(pJourGen - DateEcheance.Day)
                        If DateEcheance.Day < pJourGen Then
                            DateEcheance = DateEcheance.AddDays(-DateEcheance.Day)
                        End If
                    End If

                    ' The due date, not the period, must fall in the document-date window; an
                    ' empty bound does not filter.
                    If (strDate1 = "" OrElse DateEcheance >= DateGen) _
                    And (strDate2 = "" OrElse DateEcheance <= DateJourGenPrfc) Then

                        ' The form is frozen while the cells are written, then unfrozen.
                        SBOforms.Item(pFormUID).Freeze(True)
                        oMatrix.AddRow(1)

                        ' Column 1 is the row's check box; column 3 is skipped here and left for
                        ' the generation result.
                        tmpColonne = 1
                        tmpLigne = oMatrix.RowCount
                        CType(oMatrix.GetCellSpecific(tmpColonne, tmpLigne), SAPbouiCOM.CheckBox).Checked = True

                        tmpColonne += 1
                        CType(oMatrix.GetCellSpecific(tmpColonne, tmpLigne), SAPbouiCOM.EditText).Value = pContractID

                        tmpColonne += 2
                        CType(oMatrix.GetCellSpecific(tmpColonne, tmpLigne), SAPbouiCOM.EditText).Value = pCstmrCode

                        tmpColonne += 1
                        CType(oMatrix.GetCellSpecific(tmpColonne, tmpLigne), SAPbouiCOM.EditText).Value = pCstmrName

                        tmpColonne += 1
                        CType(oMatrix.GetCellSpecific(tmpColonne, tmpLigne), SAPbouiCOM.EditText).Value = pInstallationLocation

                        tmpColonne += 1
                        CType(oMatrix.GetCellSpecific(tmpColonne, tmpLigne), SAPbouiCOM.EditText).Value = sTypeDoc

                        tmpColonne += 1
                        CType(oMatrix.GetCellSpecific(tmpColonne, tmpLigne), SAPbouiCOM.EditText).Value = DateEcheance.ToShortDateString

                        tmpColonne += 1
                        CType(oMatrix.GetCellSpecific(tmpColonne, tmpLigne), SAPbouiCOM.EditText).Value = j.ToShortDateString

                        tmpColonne += 1
                        CType(oMatrix.GetCellSpecific(tmpColonne, tmpLigne), SAPbouiCOM.EditText).Value = DateAuthorisePrfc.ToShortDateString

                        tmpColonne += 1
                        CType(oMatrix.GetCellSpecific(tmpColonne, tmpLigne), SAPbouiCOM.EditText).Value = pDescriptio

                        tmpColonne += 1
                        CType(oMatrix.GetCellSpecific(tmpColonne, tmpLigne), SAPbouiCOM.EditText).Value = pNumDevis

                        SBOforms.Item(pFormUID).Freeze(False)

                        ' DateFact1 follows the end of the latest listed period so the dated alert
                        ' covers every listed period.
                        If DateFact1 < DateAuthorisePrfc Then DateFact1 = DateAuthorisePrfc
                        AlerteInTime = True

                        If pPrevisu = False AndAlso Not TbContrats Is Nothing Then
                            tmpColonne += 1
                            oMatrix.Columns.Item(3).Visible = True
                            ' The value returned by GenereDoc for this contract and period start
                            ' is shown in column 3 of the new row.
                            CType(oMatrix.GetCellSpecific(3, tmpLigne), SAPbouiCOM.EditText).Value = GenereDoc(TbContrats, CDate(j), CType(SBOforms.Item(pFormUID).Items.Item("oPreenr").Specific, SAPbouiCOM.OptionBtn).Selected)
                        End If
                    End If
                End If
            End If
            ' The next period starts the day after the current one ends, so periods are
            ' contiguous.
            j = DateAuthorisePrfc.AddDays(1)
            DateAuthorisePrfc = NextPeriode(j, pFrequUnite, pFrequQte).AddDays(-1)
        End While

        If AlerteTxt <> "" Then
            ' With no alert date, the alert is added only if at least one row was listed.
            If AlerteDate <= #01/01/1900# AndAlso AlerteInTime Then
                AlerteMsg += "Alerte sur le contrat " + If(TbContrats Is Nothing, pContractID, TbContrats.Fields.Item("Code").Value) + " : " + AlerteTxt + vbCrLf
            End If

            ' A dated alert is added when its date lies between the first period start and the
            ' last listed period end; both alert messages can be added for one call.
            If AlerteDate >= DateDu AndAlso AlerteDate <= DateFact1 Then
                AlerteMsg += "Alerte sur le contrat " + If(TbContrats Is Nothing, pContractID, TbContrats.Fields.Item("Code").Value) + " pour le " + AlerteDate.ToShortDateString + " : " + AlerteTxt + vbCrLf
            End If
        End If

    End Sub


#End Region

End Module
