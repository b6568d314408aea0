' Lists, and optionally creates, the billing documents still due for one contract on the
' generation form. TraiteContrat_V4 reads the filter dates from the form and caps the range with
' the contract's end and termination dates. It resumes after the last document already issued
' (Contrat_LoadDocs), then walks consecutive periods built by NextPeriode, jumping over the ranges
' returned by Contrat_LoadGels. Each period that passes the start, service-date and document-date
' filters, and that Contrat_ExistsDoc doesn't find, becomes a matrix row. Outside preview,
' GenereDoc creates the document, and warnings and contract alerts are appended to the ByRef
' AlerteMsg.
Partial Module frmGenereDocs

#Region "GenereDoc2017  : GESTION DU NOUVEAU FORMULAIRE V4"
    ''' <summary>
    ''' Traitement d'un contrat pour la génération des document (Facturation de Location ou Facturation de service)
    ''' </summary>
    ''' <remarks></remarks>
    Sub TraiteContrat_V4(ByVal pFormUID As String, ByVal pContractID As String, ByVal pCstmrCode As String, ByVal pCstmrName As String, ByVal pInstallationLocation As String,
                     ByVal pDescriptio As String, ByVal pTypeDoc As String, ByVal pStartDate As Date, ByVal pEndDate As Date, ByVal pTermDate As Date, ByVal pFrequQte As Double, ByVal pFrequUnite As String,
                     ByVal pJourGen As Integer, ByVal pNumDevis As String, ByVal pTermEchu As Boolean, _
                     Optional ByVal pPrevisu As Boolean = True, Optional ByVal TbContrats As SAPbobsCOM.Recordset = Nothing, Optional ByVal AlerteDate As Date = #1/1/1899#, Optional ByVal AlerteTxt As String = "", Optional ByRef AlerteMsg As String = Nothing)
        Dim DateCompteur As Object
        Dim DateFin As Date
        Dim DateDu As Date
        Dim DateAu As Date
        Dim DateDocDu As Date
        Dim DateDocAu As Date
        Dim TBDocs As DataTable
        Dim TBGels As DataTable
        Dim DateDebutDuTrim As Date
        Dim DateDocDuStr As String
        Dim DateDocAuStr As String
        Dim isGelDocLoaded As Boolean
        Dim isDocLoaded As Boolean
        Dim ColIndex As Integer
        Dim LigneMatrix As Integer
        Dim ExisteNewDoc As Boolean
        Dim docTag As String
        Dim rowJ() As DataRow
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oDocType As String
        Dim verif As String
        Dim iVerif As Integer
        Dim bVerif As Boolean

        verif = SBOTools.GetValDataSource(pFormUID, "cVerif", True)
        ' Any value other than blank or "N" counts as set; the Integer converts to True when
        ' non-zero, and then the DateDu lower bound is ignored when periods are filtered below.
        iVerif = If(verif = "" OrElse verif = "N", 0, 1)
        bVerif = iVerif

        ExisteNewDoc = False
        isDocLoaded = False
        isGelDocLoaded = False
        ' The 01/01/1899 start puts no lower bound on period starts in the filter below.
        Dim serviceDate As Date = #1/1/1899#
        SBOTools.AddLog("TraiteContrat " & pContractID.ToString, 5)
        If Contrat_IsMiseEnServiceAnnulée(pContractID, serviceDate) = True Then Exit Sub

        ' Every period boundary below is derived from this quantity, so a zero value is rejected
        ' before any date is computed.
        If pFrequQte = 0 Then Throw New Exception("Fréquence non définie")

        oMatrix = SBOforms.Item(pFormUID).Items.Item("Matrix").Specific

        ' C maps to sales orders, L to deliveries, and every other code to invoices; the label
        ' fills the matrix and the table name is passed to Contrat_LoadDocs.
        Select Case pTypeDoc
            Case "C"
                docTag = "Commande"
                oDocType = "ORDR"
            Case "L"
                docTag = "Livraison"
                oDocType = "ODLN"
            Case Else
                docTag = "Facture"
                oDocType = "OINV"
        End Select

        'Définition des dates de début et fin de facturation
        DateDu = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "DateDu"))

        DateDocDuStr = SBOTools.GetValEditText(pFormUID, "DateDocDu")
        ' With a blank field DateDocDu keeps the default Date value, and only the string emptiness
        ' tested later decides whether this bound applies.
        If DateDocDuStr <> "" Then DateDocDu = SBOTools.DStr2Date(DateDocDuStr)
        ' A blank DateDu starts the range one month before the document start date, if given.
        If DateDu < #1/1/1900# AndAlso DateDocDuStr <> "" Then
            DateDu = DateDocDu.AddMonths(-1)
        End If

        If SBOTools.GetValEditText(pFormUID, "DateAu").Trim <> "" Then
            DateAu = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "DateAu"))
        Else
            ' The 01/01/1899 value marks "no end given" and is replaced further down.
            DateAu = #1/1/1899#
        End If

        ' The range never goes past the contract end, nor past a termination date later than 1900.
        If pEndDate < DateAu Then DateAu = pEndDate

        If pTermDate > CDate("01/01/1900") Then
            If pTermDate < DateAu Then
                DateAu = pTermDate
            End If
        End If

        DateDocAuStr = SBOTools.GetValEditText(pFormUID, "DateDocAu")
        If DateDocAuStr <> "" Then DateDocAu = SBOTools.DStr2Date(DateDocAuStr)

        If DateAu < #1/1/1900# Then
            ' Without an explicit end, the range runs to one period after the last document date.
            DateAu = NextPeriode(DateDocAu, pFrequUnite, pFrequQte)
        End If

        DateCompteur = pStartDate
        ' DateFin is the last day of the period that starts at DateCompteur, the day before
        ' NextPeriode's result.
        DateFin = NextPeriode(DateCompteur, pFrequUnite, pFrequQte).AddDays(-1)
        ' When the first period from the contract start ends no later than one period after
        ' DateAu, the count goes on from the day after the last period issued, or starts from the
        ' contract start when none was issued (Contrat_LoadDocs then gives 01/01/1980).
        If DateFin <= NextPeriode(DateAu, pFrequUnite, pFrequQte) Then
            If isDocLoaded = False Then TBDocs = Contrat_LoadDocs(pContractID, oDocType, CType(SBOforms.Item(pFormUID).Items.Item("oPreenr").Specific, SAPbouiCOM.OptionBtn).Selected, DateFin)
            DateCompteur = If(DateFin = #1/1/1980#, pStartDate, DateFin.AddDays(1))
            DateFin = NextPeriode(DateCompteur, pFrequUnite, pFrequQte).AddDays(-1)
        End If

        If pPrevisu = False AndAlso TbContrats IsNot Nothing Then
            ' Column 3 receives the generated document's result, so it is visible only when
            ' documents are really created and hidden in preview.
            oMatrix.Columns.Item(3).Width = 50
        Else
            oMatrix.Columns.Item(3).Width = 0
        End If

        ' Each pass handles one period; the loop stops once a period would end after DateAu.
        Do While DateFin <= DateAu
            If isGelDocLoaded = False Then
                ' The flag is never set to True here, so these rows are fetched again on each
                ' pass.
                TBGels = Contrat_LoadGels(pContractID)
            End If

            ' Finds the ranges that contain the counter date, bounds included, using
            ' DataTable.Select date literals.
            rowJ = TBGels.Select("Debut<=#" & Format(DateCompteur, "yyyy-MM-dd") & "# AND Fin>=#" & Format(DateCompteur, "yyyy-MM-dd") & "#")
            If rowJ.Length() > 0 Then
                ' The counter moves to the Fin day of the first matching range. For example, with
                ' a range of 01/03–31/05 and a counter of 15/04, the next period starts on 31/05.
                DateCompteur = rowJ(0).Item("Fin")
                DateFin = NextPeriode(DateCompteur, pFrequUnite, pFrequQte).AddDays(-1)
                If DateFin > DateAu Then
                    Exit Do
                End If
            End If

            ' A period counts only if it starts on or after DateDu (unless cVerif is set) and not
            ' before serviceDate.
            If (DateCompteur >= DateDu OrElse bVerif) AndAlso DateCompteur >= serviceDate Then
                If pTermEchu Then
                    ' For billing in arrears, the document date is the period's last day.
                    DateDebutDuTrim = DateFin
                Else
                    DateDebutDuTrim = DateCompteur
                    If DateDebutDuTrim.Day > pJourGen Then
                        DateDebutDuTrim = DateDebutDuTrim.AddMonths(1)
                    End If
                    ' This sets the day to pJourGen. For example, a start of 20/01 with pJourGen 5
                    ' first moves to 20/02 (20 > 5), then back 15 days to 05/02.
                    DateDebutDuTrim = DateDebutDuTrim.AddDays(pJourGen - DateDebutDuTrim.Day)
                    If DateDebutDuTrim.Day < pJourGen Then
                        ' When the month is shorter than pJourGen, the date rolls into the next
                        ' month. For example, a start of 10/04 with pJourGen 31 gives 01/05, and
                        ' subtracting its day gives 30/04, the last day of the intended month.
                        DateDebutDuTrim = DateDebutDuTrim.AddDays(-DateDebutDuTrim.Day)
                    End If
                End If
                ' The document date must fall within DateDocDu..DateDocAu; a blank field removes
                ' that bound.
                If (DateDocDuStr <> "" AndAlso DateDebutDuTrim >= DateDocDu Or DateDocDuStr = "") And ((DateDocAuStr <> "" AndAlso DateDebutDuTrim <= DateDocAu) Or DateDocAuStr = "") Then
                    ' !!!!!Traitement de la ligne !!!!!
                    If Contrat_ExistsDoc(TBDocs, DateCompteur, DateFin) = False Then
                        ' The form stays frozen while the new row's cells are filled, and is
                        ' released right after.
                        SBOforms.Item(pFormUID).Freeze(True)
                        oMatrix.AddRow(1)
                        ColIndex = 1
                        ' The new row is the last one, so its index equals the row count.
                        LigneMatrix = oMatrix.RowCount()
                        CType(oMatrix.GetCellSpecific(ColIndex, LigneMatrix), SAPbouiCOM.CheckBox).Checked = True
                        ColIndex = ColIndex + 1
                        CType(oMatrix.GetCellSpecific(ColIndex, LigneMatrix), SAPbouiCOM.EditText).Value = pContractID
                        ' Column 3 is skipped here; it is filled only after generation.
                        ColIndex = ColIndex + 2
                        CType(oMatrix.GetCellSpecific(ColIndex, LigneMatrix), SAPbouiCOM.EditText).Value = pCstmrCode
                        ColIndex = ColIndex + 1
                        CType(oMatrix.GetCellSpecific(ColIndex, LigneMatrix), SAPbouiCOM.EditText).Value = pCstmrName
                        ColIndex = ColIndex + 1
                        CType(oMatrix.GetCellSpecific(ColIndex, LigneMatrix), SAPbouiCOM.EditText).Value = pInstallationLocation
                        ColIndex = ColIndex + 1
                        CType(oMatrix.GetCellSpecific(ColIndex, LigneMatrix), SAPbouiCOM.EditText).Value = docTag
                        ColIndex = ColIndex + 1
                        CType(oMatrix.GetCellSpecific(ColIndex, LigneMatrix), SAPbouiCOM.EditText).Value = DateDebutDuTrim.ToShortDateString()
                        ColIndex = ColIndex + 1
                        CType(oMatrix.GetCellSpecific(ColIndex, LigneMatrix), SAPbouiCOM.EditText).Value = DateCompteur.ToShortDateString()
                        ColIndex = ColIndex + 1
                        CType(oMatrix.GetCellSpecific(ColIndex, LigneMatrix), SAPbouiCOM.EditText).Value = DateFin.ToShortDateString()
                        ColIndex = ColIndex + 1
                        CType(oMatrix.GetCellSpecific(ColIndex, LigneMatrix), SAPbouiCOM.EditText).Value = pDescriptio
                        ColIndex = ColIndex + 1
                        CType(oMatrix.GetCellSpecific(ColIndex, LigneMatrix), SAPbouiCOM.EditText).Value = pNumDevis
                        SBOforms.Item(pFormUID).Freeze(False)
                        ' The row is still added when another document covers part of the period,
                        ' and a warning naming the contract Code is appended.
                        If Contrat_ExistsDocPartiel(TBDocs, DateCompteur, DateFin) = True Then
                            AlerteMsg += "ATTENTION : Le contrat " + TbContrats.Fields.Item("Code").Value + " a déjà été facturé pour une partie de la période " + Format(DateCompteur, "dd/MM/yyyy") + "-" + Format(DateFin, "dd/MM/yyyy") + " !" + vbCrLf
                        End If
                        ExisteNewDoc = True
                        If pPrevisu = False AndAlso TbContrats IsNot Nothing Then
                            ColIndex += 1
                            ' GenereDoc runs once per new period, from that period's start date,
                            ' and its return value is written in column 3 of the same row.
                            CType(oMatrix.GetCellSpecific(3, LigneMatrix), SAPbouiCOM.EditText).Value = GenereDoc(TbContrats, DateCompteur, CType(SBOforms.Item(pFormUID).Items.Item("oPreenr").Specific, SAPbouiCOM.OptionBtn).Selected)
                        End If
                    End If
                End If
            End If

            ' The next period starts the day after this one ends, so periods never overlap or
            ' leave gaps.
            DateCompteur = DateFin.AddDays(1)
            DateFin = NextPeriode(DateCompteur, pFrequUnite, pFrequQte).AddDays(-1)
        Loop


        If AlerteTxt <> "" Then
            If AlerteDate <= #1/1/1900# Then
                ' An undated alert is reported only if this call added at least one row.
                If ExisteNewDoc = True Then
                    AlerteMsg += "Alerte sur le contrat " + TbContrats.Fields.Item("Code").Value + " : " + AlerteTxt + vbCrLf
                End If
            End If
            ' A dated alert is reported when its date lies within DateDu..DateAu, whether or not
            ' rows were added.
            If AlerteDate >= DateDu AndAlso AlerteDate <= DateAu Then
                AlerteMsg += "Alerte sur le contrat " + TbContrats.Fields.Item("Code").Value + " pour le " + AlerteDate.ToShortDateString + " : " + AlerteTxt + vbCrLf
            End If
        End If

    End Sub


#End Region
End Module
