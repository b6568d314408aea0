' Works out document periods for a contract: it steps dates by a frequency, loads frozen intervals
' from the contract event table and existing document periods into in-memory DataTables, and tests
' candidate periods against them. The loaders query through SBOcomp recordsets and return tables
' whose column names (Debut/Fin, DebutPeriode/FinPeriode) the matching test functions rely on in
' their Select filters. A table from Contrat_LoadGels must therefore go to the gel tests, and one
' from Contrat_LoadDocs to the document tests. Contrat_GetNextPeriodeDateDeb combines event dates
' with the latest document period end to pick the next start date. Every contract ID passes
' through SqlEntier before entering SQL text.
Imports System.Data.OleDb
Imports ObsaTix.Objets
Imports LorriNo
Imports LorriNo.SBOTools
Partial Module frmGenereDocs
    Public Function NextPeriode(ByVal pDateDebPeriode As Date, ByVal pFrequUnite As String, ByVal pFrequQte As Double) As Date
        ' J adds days, S adds weeks, M adds months and A adds years; any other unit falls back to
        ' months. Only the day and week cases keep a fractional quantity. CInt rounds to even, so
        ' 2.5 months adds 2. AddMonths clamps to the month end, so 31/01 plus 1 month gives the
        ' last day of February.
        Select Case pFrequUnite
            Case "J"
                Return pDateDebPeriode.AddDays(pFrequQte)
            Case "S"
                Return pDateDebPeriode.AddDays(pFrequQte * 7)
            Case "M"
                Return pDateDebPeriode.AddMonths(CInt(pFrequQte))
            Case "A"
                Return pDateDebPeriode.AddYears(CInt(pFrequQte))
            Case Else
                Return pDateDebPeriode.AddMonths(CInt(pFrequQte))
        End Select
    End Function

    ''' <summary>
    ''' Charge les périodes gelées d'un contrat
    ''' </summary>
    ''' <remarks>OUT: colonne Debut=Date début, colonne Fin=Date fin</remarks>
    Public Function Contrat_LoadGels(ByVal pContractID As String) As DataTable
        Dim rs As SAPbobsCOM.Recordset
        Dim rsDet As SAPbobsCOM.Recordset
        Dim dt As DataTable
        Dim drNew As DataRow

        rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rsDet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        dt = New DataTable
        dt.Columns.Add("Debut", GetType(DateTime))
        dt.Columns.Add("Fin", GetType(DateTime))

        ' Each Nature 3 event, in date order, opens one interval, and one row is added per event.
        rs.DoQuery("SELECT U_Date1 FROM [@IXVINOR_LocaOne_EvtCS] WHERE U_ContractID=" & SqlEntier(pContractID) & " AND U_Nature=3 AND U_Annule<>'Y' ORDER BY U_Date1")
        While rs.EoF = False
            drNew = dt.Rows.Add()
            drNew("Debut") = rs.Fields.Item("U_Date1").Value
            ' The interval ends at the earliest Nature 4 date on or after its start. An open start
            ' can therefore share the same closing event with a later start.
            rsDet.DoQuery("SELECT Min(U_Date1) FROM [@IXVINOR_LocaOne_EvtCS] WHERE U_ContractID=" & SqlEntier(pContractID) & " AND U_Nature=4 AND U_Annule<>'Y' AND U_Date1>='" & Date2SQL(rs.Fields.Item("U_Date1").Value) & "'")
            ' When the query has no row, or returns 30/12/1899, the interval is treated as open
            ' and ends on 31/12/2099.
            If (rsDet.EoF = True) OrElse (rsDet.Fields.Item(0).Value = CDate("30/12/1899")) Then
                drNew("Fin") = CDate("31/12/2099")
            Else
                drNew("Fin") = rsDet.Fields.Item(0).Value
            End If
            rs.MoveNext()
        End While

        Return dt
    End Function
    Public Function Contrat_IsPeriodeTotallementGelée(ByVal pdtGels As DataTable, ByVal pDateDebPeriode As Date, ByVal pDateFinPeriode As Date) As Boolean
        ' True only when one single gel row contains the whole period. For example, a gel from
        ' 01/03 to 31/12/2099 covers 01/04–30/04. Two adjacent gels that together cover the period
        ' do not count.
        Return (pdtGels.Select("Debut<=#" & Format(pDateDebPeriode, "yyyy-MM-dd") & "# AND Fin>=#" & Format(pDateFinPeriode, "yyyy-MM-dd") & "#").Length > 0)
    End Function

    Public Function Contrat_IsPeriodePartiellementGelée(ByVal pdtGels As DataTable, ByVal pDateDebPeriode As Date, ByVal pDateFinPeriode As Date) As Boolean
        ' The first test matches a gel that contains the start and runs past it, the second a gel
        ' that contains the end, and the third a gel lying inside the period. A fully frozen
        ' period also passes the first test, so this returns True for it too.
        Return (pdtGels.Select("Debut<=#" & Format(pDateDebPeriode, "yyyy-MM-dd") & "# AND Fin>#" & Format(pDateDebPeriode, "yyyy-MM-dd") & "#").Length > 0) _
            OrElse (pdtGels.Select("Debut<=#" & Format(pDateFinPeriode, "yyyy-MM-dd") & "# AND Fin>=#" & Format(pDateFinPeriode, "yyyy-MM-dd") & "#").Length > 0) _
            OrElse (pdtGels.Select("Debut>=#" & Format(pDateDebPeriode, "yyyy-MM-dd") & "# AND Fin<#" & Format(pDateFinPeriode, "yyyy-MM-dd") & "#").Length > 0)
    End Function

    ''' <summary>
    ''' Récupère la date de début de prochaine période
    ''' </summary>
    ''' <param name="pTableDoc">Facture, Avoir ou Retrait</param>
    ''' <param name="pPreEnr">Ajouter les préenregistrés dans la recherche</param>
    Public Function Contrat_GetNextPeriodeDateDeb(ByVal pContractID As String, ByVal pTableDoc As String, ByVal pPreEnr As Boolean) As Date
        Dim rs As SAPbobsCOM.Recordset
        Dim rsPeriode As SAPbobsCOM.Recordset
        Dim dateRet As Date
        Dim dateMES As Date
        Dim dateMaxPeriodeDoc As Date
        Dim sSql As String
        Dim tableDocL As String

        rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rsPeriode = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        dateRet = CDate("01/01/1980")
        dateMES = CDate("01/01/1980")
        dateMaxPeriodeDoc = CDate("01/01/1980")
        ' Builds the line table name from the header name, so a value such as OINV gives INV1.
        ' pTableDoc needs at least four characters.
        tableDocL = pTableDoc.Substring(1, 3) & "1"

        'récupère la dernière date de l'état
        rs.DoQuery("SELECT MAX(U_Date1) FROM [@IXVINOR_LocaOne_EvtCS] WHERE U_ContractID=" & SqlEntier(pContractID) & " AND U_Nature=3 AND U_Annule<>'Y'")
        If rs.EoF = False Then
            ' Dates are only looked up when a Nature 3 event exists after 01/01/1980. Otherwise
            ' dateRet stays at 01/01/1980.
            If rs.Fields.Item(0).Value > CDate("01/01/1980") Then
                ' date de mise en service trouvée
                rsPeriode.DoQuery("SELECT MAX(U_Date1) FROM [@IXVINOR_LocaOne_EvtCS] WHERE U_ContractID=" & SqlEntier(pContractID) & " AND U_Nature=4 AND U_Annule<>'Y'")
                ' With a Nature 3 event but no valid Nature 4 date, dateMES becomes 31/12/2099.
                If rsPeriode.EoF = True OrElse rsPeriode.Fields.Item(0).Value < CDate("01/01/1980") Then
                    ' date de fin pas trouvée
                    dateMES = CDate("31/12/2099")
                Else
                    dateMES = GetDate(rsPeriode.Fields.Item(0).Value, CDate("31/12/2099"))
                End If

            End If
        End If
        dateRet = dateMES

        ' récupère la fin de la période précédente
        sSql = "SELECT MAX(Fin) FROM (" & _
               "SELECT MAX(U_IXVINOR_FinPer) AS Fin " & _
               "FROM " & pTableDoc & " T0 INNER JOIN " & tableDocL & " T1 ON T1.DocEntry=T0.DocEntry " & _
               "WHERE U_IXVINOR_ContractID=" & SqlEntier(pContractID) & " AND CANCELED='N' AND ISNULL(T1.TargetType,0)<>14"
        ' Drafts from ODRF are added through UNION ALL; closed drafts are left out. The outer MAX
        ' over the derived table v picks the later of the two maxima.
        If pPreEnr = True Then
            ' Cas cela doive prendre en compte les préenregistrés
            sSql = sSql & " UNION ALL " & _
                          "SELECT MAX(U_IXVINOR_FinPer) AS Fin FROM ODRF " & _
                          "WHERE U_IXVINOR_ContractID=" & SqlEntier(pContractID) & " AND CANCELED='N' and DocStatus<>'C' "
        End If
        sSql = sSql & ")v"
        rs.DoQuery(sSql)
        If rs.EoF = False Then
            dateMaxPeriodeDoc = GetDate(rs.Fields.Item(0).Value, #12/31/1899#)
        End If

        ' calcule la prochaine période
        If dateMaxPeriodeDoc > dateRet Then
            dateRet = dateMaxPeriodeDoc.AddDays(1)
        End If

        Return dateRet
    End Function

    ''' <summary>
    ''' Renvoi la liste des documents contrats sous forme d'un datatable avec date debut prériode et date fin période
    ''' </summary>
    ''' <param name="pTableDoc">Facture, Avoir ou Retrait</param>
    ''' <param name="pMaxFinPeriode">Date maxi de fin de période sur le doc trouvée</param>
    Public Function Contrat_LoadDocs(ByVal pContractID As String, ByVal pTableDoc As String, ByVal pPreEnr As Boolean, Optional ByRef pMaxFinPeriode As DateTime = Nothing) As DataTable

        Dim sSql As String
        Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim dt As DataTable
        Dim drNew As DataRow
        Dim maxPer As DateTime

        dt = New DataTable
        dt.Columns.Add("DebutPeriode", GetType(DateTime))
        dt.Columns.Add("FinPeriode", GetType(DateTime))
        maxPer = CDate("01/01/1980")
        ' Unlike Contrat_GetNextPeriodeDateDeb, this query does not filter on line TargetType or
        ' on draft DocStatus.
        sSql = "SELECT U_IXVINOR_DebPer, U_IXVINOR_FinPer FROM " & pTableDoc & " WHERE U_IXVINOR_ContractID=" & SqlEntier(pContractID) & " AND CANCELED='N'"
        If pPreEnr = True Then
            sSql = sSql & " Union all " & _
                          "Select U_IXVINOR_DebPer, U_IXVINOR_FinPer FROM ODRF " & _
                          "WHERE U_IXVINOR_ContractID=" & SqlEntier(pContractID) & " AND CANCELED='N'"
        End If
        rs.DoQuery(sSql)

        While rs.EoF = False
            drNew = dt.Rows.Add()
            drNew("DebutPeriode") = rs.Fields.Item("U_IXVINOR_DebPer").Value
            drNew("FinPeriode") = rs.Fields.Item("U_IXVINOR_FinPer").Value
            ' Tracks the latest FinPeriode for the ByRef output. With no rows, the caller receives
            ' 01/01/1980.
            If drNew("FinPeriode") > maxPer Then
                maxPer = CDate(drNew("FinPeriode"))
            End If
            rs.MoveNext()
        End While
        pMaxFinPeriode = maxPer

        Return dt
    End Function
    Public Function Contrat_ExistsDoc(ByVal pdtDocs As DataTable, ByVal pDateDebPeriode As Date, ByVal pDateFinPeriode As Date) As Boolean
        Dim sSql As String

        ' au moins 1 document couvre la période
        sSql = "DebutPeriode<=#" & Format(pDateDebPeriode, "yyyy-MM-dd") & "# AND FinPeriode>=#" & Format(pDateFinPeriode, "yyyy-MM-dd") & "#"
        AddLog("LocaOne : Test existance doc " & sSql, SBOTools.LOGLEVEL.moyen)

        Return (pdtDocs.Select(sSql).Length > 0)

    End Function

    Public Function Contrat_ExistsDocPartiel(ByVal pdtDocs As DataTable, ByVal pDateDebPeriode As Date, ByVal pDateFinPeriode As Date) As Boolean
        Dim sSql As String

        ' document couvrant partiellement la période
        sSql = "(FinPeriode>=#" & Format(pDateDebPeriode, "yyyy-MM-dd") & "# AND FinPeriode<#" & Format(pDateFinPeriode, "yyyy-MM-dd") & _
               "#) " & _
               " OR (DebutPeriode>#" & Format(pDateDebPeriode, "yyyy-MM-dd") & "# AND DebutPeriode<=#" & Format(pDateFinPeriode, "yyyy-MM-dd") & "#)"
        AddLog("LocaOne : Test existance doc periode partielle " & sSql, SBOTools.LOGLEVEL.moyen)

        Return (pdtDocs.Select(sSql).Length > 0)
    End Function

    ''' <summary>
    ''' Test si le contrat a une mise en service annulée
    ''' </summary>
    ''' <param name="pDateTrfSiPasMES">Si annulée date de transfert si plus de mise en service</param>
    Public Function Contrat_IsMiseEnServiceAnnulée(ByVal pContractID As String, ByRef pDateTrfSiPasMES As Date) As Boolean
        Dim rs As SAPbobsCOM.Recordset
        rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        ' Callers get 01/01/1899 whenever no transfer date is read.
        pDateTrfSiPasMES = #1/1/1899#
        ' ISNULL turns "no Nature 1 event" into -1. Otherwise the highest numeric Code marks the
        ' latest such event.
        rs.DoQuery("SELECT ISNULL(Max(Cast(Code as Int)),-1) FROM [@IXVINOR_LocaOne_EvtCS] WHERE U_ContractID=" & SqlEntier(pContractID) & " AND U_Nature=1")
        If rs.EoF = True Then
            Return False
        End If
        If rs.Fields.Item(0).Value = -1 Then
            ' Pas de mise en service => on regarde si le transfert est annulé
            rs.DoQuery("SELECT TOP 1 U_Annule, U_Date1 FROM [@IXVINOR_LocaOne_EvtCS] WHERE U_ContractID=" & SqlEntier(pContractID) & " AND U_Nature=2 ORDER BY U_Annule, CAST(Code AS INT)")
            If rs.EoF = True Then
                Return False
            End If
            pDateTrfSiPasMES = rs.Fields.Item("U_Date1").Value
            Return (rs.Fields.Item("U_Annule").Value = "Y")
        Else
            ' Mise en service => annulation ?
            rs.DoQuery("SELECT U_Annule FROM [@IXVINOR_LocaOne_EvtCS] WHERE Code=" & rs.Fields.Item(0).Value.ToString)
            Return (rs.Fields.Item(0).Value = "Y")
        End If

    End Function

    ''' <summary>
    ''' Rend un identifiant numérique sûr pour une requête SQL
    ''' </summary>
    Private Function SqlEntier(ByVal pValeur As String) As String
        ' Val reads the leading number and CLng rounds to even, so "42" gives "42", "12abc" gives
        ' "12", "abc" or "" gives "0" and "3.5" gives "4". A value outside the Long range makes
        ' CLng throw.
        Return CLng(Val(pValeur)).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

End Module
