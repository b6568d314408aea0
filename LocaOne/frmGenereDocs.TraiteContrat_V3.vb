Partial Module frmGenereDocs

#Region "GenereDoc V3"
    ''' <summary>
    ''' Traitement d'un contrat pour la génération des documents (moteur V3). The periods follow
    ''' one another from the contract start, one frequency long, up to DateAu (or one month past
    ''' DateDocAu), the contract end and its termination date. A period is listed when no document
    ''' (nor draft, with oPreenr) of the contract covers it whole and it is not wholly frozen; a
    ''' partly frozen or partly billed period is listed with a warning in AlerteMsg. Periods before
    ''' DateDu are skipped. The document date is the period end when billed in arrears, otherwise
    ''' day pJourGen on or after the period start (the month end for a shorter month); it must lie
    ''' between DateDocDu and DateDocAu when they are given. In generation mode (pPrevisu False) each
    ''' listed period gets its document, whose reference goes in column 3.
    ''' </summary>
    Sub TraiteContrat_V3(ByVal pFormUID As String, ByVal pContractID As String, ByVal pCstmrCode As String, ByVal pCstmrName As String, ByVal pInstallationLocation As String,
                     ByVal pDescriptio As String, ByVal pTypeDoc As String, ByVal pStartDate As Date, ByVal pEndDate As Date, ByVal pTermDate As Date, ByVal pFrequQte As Double, ByVal pFrequUnite As String,
                     ByVal pJourGen As Integer, ByVal pNumDevis As String, ByVal pTermEchu As Boolean,
                     Optional ByVal pPrevisu As Boolean = True, Optional ByVal TbContrats As SAPbobsCOM.Recordset = Nothing, Optional ByVal AlerteDate As Date = #1/1/1899#, Optional ByVal AlerteTxt As String = "", Optional ByRef AlerteMsg As String = Nothing)
        Dim DateCompteur, DateFin, DateDu, DateAu, DateDoc As Date
        Dim DateDocDuStr, DateDocAuStr, docTag, oDocType As String
        Dim TBDocs, TBGels As DataTable
        Dim ExisteNewDoc As Boolean = False
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim PreEnr As Boolean = CType(SBOforms.Item(pFormUID).Items.Item("oPreenr").Specific, SAPbouiCOM.OptionBtn).Selected
        Dim Valeurs() As String
        Dim LigneMatrix As Integer

        SBOTools.AddLog("TraiteContrat_V3 " & pContractID.ToString, 5)
        ' A zero frequency gives no period length, so the contract is rejected before any period
        ' is computed.
        If pFrequQte = 0 Then Throw New Exception("Fréquence non définie")

        oMatrix = SBOforms.Item(pFormUID).Items.Item("Matrix").Specific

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
        DateDocAuStr = SBOTools.GetValEditText(pFormUID, "DateDocAu")
        If SBOTools.GetValEditText(pFormUID, "DateAu").Trim <> "" Then
            DateAu = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "DateAu"))
        Else
            DateAu = SBOTools.DStr2Date(DateDocAuStr).AddMonths(1)
        End If
        If pEndDate < DateAu Then DateAu = pEndDate
        ' A termination date only cuts the range when it is actually set, meaning after 1900.
        If pTermDate > #1/1/1900# AndAlso pTermDate < DateAu Then DateAu = pTermDate

        TBDocs = Contrat_LoadDocs(pContractID, oDocType, PreEnr)
        TBGels = Contrat_LoadGels(pContractID)

        ' Column 3 receives the created document's reference, so it is shown only when documents
        ' are created.
        If pPrevisu = False AndAlso TbContrats IsNot Nothing Then
            oMatrix.Columns.Item(3).Width = 50
        Else
            oMatrix.Columns.Item(3).Width = 0
        End If

        DateCompteur = pStartDate
        DateFin = NextPeriode(DateCompteur, pFrequUnite, pFrequQte).AddDays(-1)
        Do While DateFin <= DateAu
            If DateCompteur >= DateDu AndAlso Not Contrat_IsPeriodeTotallementGelée(TBGels, DateCompteur, DateFin) AndAlso Not Contrat_ExistsDoc(TBDocs, DateCompteur, DateFin) Then
                If pTermEchu Then
                    DateDoc = DateFin
                Else
                    ' Example: start 20/03 with pJourGen 10 gives 10/04; pJourGen 31 in February
                    ' gives the last day of February.
                    DateDoc = DateCompteur
                    If DateDoc.Day > pJourGen Then DateDoc = DateDoc.AddMonths(1)
                    DateDoc = DateDoc.AddDays(pJourGen - DateDoc.Day)
                    If DateDoc.Day < pJourGen Then DateDoc = DateDoc.AddDays(-DateDoc.Day)
                End If
                ' Each document date bound applies only when it is filled in.
                If (DateDocDuStr = "" OrElse DateDoc >= SBOTools.DStr2Date(DateDocDuStr)) AndAlso (DateDocAuStr = "" OrElse DateDoc <= SBOTools.DStr2Date(DateDocAuStr)) Then
                    ' Columns 2 to 12; column 3 is left for the generated document.
                    Valeurs = New String() {pContractID, Nothing, pCstmrCode, pCstmrName, pInstallationLocation, docTag, DateDoc.ToShortDateString, DateCompteur.ToShortDateString, DateFin.ToShortDateString, pDescriptio, pNumDevis}
                    SBOforms.Item(pFormUID).Freeze(True)
                    oMatrix.AddRow(1)
                    LigneMatrix = oMatrix.RowCount
                    CType(oMatrix.GetCellSpecific(1, LigneMatrix), SAPbouiCOM.CheckBox).Checked = True
                    For i As Integer = 0 To Valeurs.Length - 1
                        If Valeurs(i) IsNot Nothing Then CType(oMatrix.GetCellSpecific(i + 2, LigneMatrix), SAPbouiCOM.EditText).Value = Valeurs(i)
                    Next
                    SBOforms.Item(pFormUID).Freeze(False)
                    If Contrat_IsPeriodePartiellementGelée(TBGels, DateCompteur, DateFin) Then
                        AlerteMsg += "ATTENTION : Le contrat " & pContractID & " est gelé sur une partie de la période " & Format(DateCompteur, "dd/MM/yyyy") & "-" & Format(DateFin, "dd/MM/yyyy") & " !" & vbCrLf
                    End If
                    If Contrat_ExistsDocPartiel(TBDocs, DateCompteur, DateFin) Then
                        AlerteMsg += "ATTENTION : Le contrat " & pContractID & " a déjà été facturé pour une partie de la période " & Format(DateCompteur, "dd/MM/yyyy") & "-" & Format(DateFin, "dd/MM/yyyy") & " !" & vbCrLf
                    End If
                    ExisteNewDoc = True
                    If pPrevisu = False AndAlso TbContrats IsNot Nothing Then
                        CType(oMatrix.GetCellSpecific(3, LigneMatrix), SAPbouiCOM.EditText).Value = GenereDoc(TbContrats, DateCompteur, PreEnr)
                    End If
                End If
            End If

            DateCompteur = DateFin.AddDays(1)
            DateFin = NextPeriode(DateCompteur, pFrequUnite, pFrequQte).AddDays(-1)
        Loop

        ' An undated alert is reported only when a new row was added. A dated alert is reported
        ' when its date falls inside the range.
        If AlerteTxt <> "" Then
            If AlerteDate <= #1/1/1900# AndAlso ExisteNewDoc Then
                AlerteMsg += "Alerte sur le contrat " & pContractID & " : " & AlerteTxt & vbCrLf
            End If
            If AlerteDate >= DateDu AndAlso AlerteDate <= DateAu Then
                AlerteMsg += "Alerte sur le contrat " & pContractID & " pour le " & AlerteDate.ToShortDateString & " : " & AlerteTxt & vbCrLf
            End If
        End If

    End Sub
#End Region

End Module
