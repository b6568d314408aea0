''' <summary>
''' Small conversion and cleaning helpers shared by ADOTools, LorriNo and LocaOne. A Module, so its
''' members are reached as Objets.X and also unqualified in files that import ObsaTix.
''' </summary>
Public Module Objets

    ''' <summary>
    ''' Value made ready to sit between quotes in an SQL literal: quotes doubled, Nothing/DBNull give "".
    ''' </summary>
    Public Function StrClean(ByVal pValeur As Object) As String
        Return GetStr(pValeur, False).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Tolerant Val: Nothing, DBNull and "" give 0, and "," is taken as the decimal separator.
    ''' </summary>
    Public Function xVal(ByVal pValeur As Object) As Double
        Return Val(GetStr(pValeur, False).Replace(",", ".").Replace(" ", "").Replace(ChrW(160), ""))
    End Function

    ''' <summary>
    ''' Text of a value; Nothing and DBNull give "". pTrim removes the spaces around it.
    ''' </summary>
    Public Function GetStr(ByVal pValeur As Object, ByVal pTrim As Boolean) As String
        If pValeur Is Nothing OrElse IsDBNull(pValeur) Then Return ""
        If pTrim Then Return pValeur.ToString.Trim
        Return pValeur.ToString
    End Function

    ''' <summary>
    ''' Number of a value; Nothing, DBNull and "" give pDefault.
    ''' </summary>
    Public Function GetVal(ByVal pValeur As Object, ByVal pDefault As Double) As Double
        If GetStr(pValeur, True) = "" Then Return pDefault
        If IsNumeric(pValeur) Then Return CDbl(pValeur)
        Return xVal(pValeur)
    End Function

    ''' <summary>
    ''' Date of a value; Nothing, DBNull and anything that is no date give pDefault.
    ''' </summary>
    Public Function GetDate(ByVal pValeur As Object, ByVal pDefault As Date) As Date
        If TypeOf pValeur Is Date Then Return CDate(pValeur)
        If IsDate(GetStr(pValeur, True)) Then Return CDate(GetStr(pValeur, True))
        Return pDefault
    End Function

    ''' <summary>
    ''' Date as SQL and the UI data sources take it: yyyyMMdd (a string already in that form is
    ''' kept). Nothing, DBNull and "" give "". pQuotes puts it between quotes, pTime adds the time.
    ''' </summary>
    Public Function Date2SQL(ByVal pDate As Object, Optional ByVal pQuotes As Boolean = False, Optional ByVal pTime As Boolean = False) As String
        Dim s As String = GetStr(pDate, True)
        If s = "" Then Return ""
        Dim d As Date
        If TypeOf pDate Is Date Then
            d = CDate(pDate)
        ElseIf Not Date.TryParseExact(s, "yyyyMMdd", Nothing, Globalization.DateTimeStyles.None, d) Then
            d = CDate(s)
        End If
        s = d.ToString(If(pTime, "yyyyMMdd HH:mm:ss", "yyyyMMdd"))
        If pQuotes Then s = "'" & s & "'"
        Return s
    End Function

    ''' <summary>
    ''' Column or file name cleaned: spaces become "_", only letters, digits, "_" and "-" are kept.
    ''' </summary>
    Public Function CleanNomChamp(ByVal pNom As String) As String
        Dim mSB As New Text.StringBuilder
        For Each c As Char In GetStr(pNom, True)
            If c = " "c Then
                mSB.Append("_"c)
            ElseIf Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "-"c Then
                mSB.Append(c)
            End If
        Next
        Return mSB.ToString
    End Function

    ''' <summary>
    ''' Number written for an SQL literal: spaces dropped, "." as decimal separator unless pVirgule,
    ''' booleans as 1/0; an empty value gives NULL when pNullSiVide, else 0.
    ''' </summary>
    Public Function ValClean(ByVal pValeur As String, ByVal pVirgule As Boolean, ByVal pNullSiVide As Boolean) As String
        Dim s As String = GetStr(pValeur, True).Replace(" ", "").Replace(ChrW(160), "")
        If s = "" Then Return If(pNullSiVide, "NULL", "0")
        If s.Equals("True", StringComparison.OrdinalIgnoreCase) Then Return "1"
        If s.Equals("False", StringComparison.OrdinalIgnoreCase) Then Return "0"
        If pVirgule Then Return s.Replace(".", ",")
        Return s.Replace(",", ".")
    End Function

    ''' <summary>
    ''' The smaller of two values.
    ''' </summary>
    Public Function Min(ByVal a As Double, ByVal b As Double) As Double
        If a < b Then Return a
        Return b
    End Function

    ''' <summary>
    ''' Writes the table as text: a header line of column names when pHeader, then one line per row,
    ''' values separated by pSep. A value holding the separator, a quote or a line break is quoted.
    ''' </summary>
    Public Sub WriteDataTableInFile(ByVal pDT As DataTable, ByVal pSW As IO.StreamWriter, ByVal pSep As String, ByVal pHeader As Boolean)
        Dim vValeurs As New List(Of String)
        If pHeader Then
            For Each c As DataColumn In pDT.Columns
                vValeurs.Add(CsvVal(c.ColumnName, pSep))
            Next
            pSW.WriteLine(String.Join(pSep, vValeurs))
        End If
        For Each r As DataRow In pDT.Rows
            vValeurs.Clear()
            For Each v As Object In r.ItemArray
                vValeurs.Add(CsvVal(GetStr(v, False), pSep))
            Next
            pSW.WriteLine(String.Join(pSep, vValeurs))
        Next
    End Sub

    Private Function CsvVal(ByVal s As String, ByVal pSep As String) As String
        If s.Contains(pSep) OrElse s.Contains("""") OrElse s.Contains(vbCr) OrElse s.Contains(vbLf) Then Return """" & s.Replace("""", """""") & """"
        Return s
    End Function

    ''' <summary>
    ''' Adds every item of pSource to pDestination, so pDestination stays whole when pSource is emptied.
    ''' </summary>
    Public Sub CopyCol(ByVal pSource As Collection, ByVal pDestination As Collection)
        For Each v As Object In pSource
            pDestination.Add(v)
        Next
    End Sub

    ''' <summary>
    ''' Gives memory back at the end of a heavy step: a full garbage collection, and with pWait the
    ''' pending finalizers are run and collected too.
    ''' </summary>
    Public Sub MaximizeRam(ByVal pWait As Boolean)
        GC.Collect()
        If pWait Then
            GC.WaitForPendingFinalizers()
            GC.Collect()
        End If
    End Sub

End Module
