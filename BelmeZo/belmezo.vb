Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports Microsoft.Office.Interop.Word.WdCollapseDirection
Imports Microsoft.Office.Interop.Word.WdFindWrap
Imports Microsoft.Office.Interop.Word.WdReplace

Public Class BelmeZo

    Public Shared Function FindField(ByRef pWordDoc As Document, ByVal pFieldName As String) As Integer
        Dim i As Integer = 0

        For i = 1 To pWordDoc.Fields.Count
            ' Codes are compared after trimming both sides; returns the 1-based field index, or 0
            ' when none matches.
            If Trim(pWordDoc.Fields(i).Code.Text) = Trim(pFieldName) Then
                Return i
            End If
        Next i
        Return 0
    End Function

    Public Shared Sub SetFieldValue(ByRef pWordDoc As Document, ByVal pFieldName As String, ByVal pValue As String)
        Dim i As Integer = 0

        For i = 1 To pWordDoc.Fields.Count
            ' Every matching field is set, not only the first.
            If Trim(pWordDoc.Fields(i).Code.Text) = Trim(pFieldName) Then
                pWordDoc.Fields(i).Result.Text = pValue
            End If
        Next
    End Sub

    Public Shared Sub SearchAndReplace _
        (ByVal pWordDoc As Document, ByVal pAncienTexte As String, ByVal pNouveauTexte As String)

        Dim lWordApp As Application = pWordDoc.Application
        lWordApp.Selection.Find.ClearFormatting()
        lWordApp.Selection.Find.Replacement.ClearFormatting()
        With lWordApp.Selection.Find
            .Text = pAncienTexte
            .Replacement.Text = pNouveauTexte
            .Forward = True
            ' wdFindContinue wraps past the document end so replacement covers text before the
            ' selection too.
            .Wrap = wdFindContinue
            .Format = False
            .MatchCase = False
            .MatchWholeWord = False
            .MatchWildcards = False
            .MatchSoundsLike = False
            .MatchAllWordForms = False
        End With

        lWordApp.Selection.Find.Execute()

        With lWordApp.Selection
            If .Find.Forward Then
                ' Forward is always True here, so the selection collapses to the start of the
                ' first match and ReplaceAll includes it.
                .Collapse(wdCollapseStart)
            Else
                .Collapse(wdCollapseEnd)
            End If
            .Find.Execute _
             (Replace:=wdReplaceAll)
        End With

        lWordApp = Nothing
    End Sub

    Public Shared Sub CopySelection(ByVal pWordDoc As Document)
        pWordDoc.Application.Selection.Copy()
    End Sub
    Private Shared Sub Paste(ByVal pWordDoc As Document)
        pWordDoc.Application.Selection.Paste()
    End Sub

    Public Shared Sub FusionWord(ByRef pWdoc As Document, ByVal pDS As DataSet)
        ' Whole document, from position 0 to the end of its last character.
        FusionWordFromTo(pWdoc, pDS, 0, pWdoc.Characters.Last.End)
    End Sub

    Private Shared Sub oldFusionWord(ByRef pWdoc As Document, ByVal pDS As DataSet)

        Dim oldText As String
        Dim res2 As Boolean
        Dim resClose As Boolean
        Dim realEnd As Integer
        res2 = pWdoc.Application.Selection.Find.Execute(FindText:="$FOREACH:")

        res2 = pWdoc.Application.Selection.Find.Execute(FindText:="$[")
        Do Until res2 = False
            '=========================================================
            'copy contributor data into result doc
            'get cursor start position
            realEnd = pWdoc.Application.Selection.Start
            pWdoc.Application.Selection.End = 0

            resClose = pWdoc.Application.Selection.Find.Execute(FindText:="]")
            If resClose Then
                pWdoc.Application.Selection.Start = realEnd
                oldText = pWdoc.Application.Selection.Text
                Dim tableName As String = Mid(oldText, 3, InStr(oldText, ".", ) - 3)
                oldText = Mid(oldText, InStr(oldText, ".", ) + 1)

                oldText = Left(oldText, oldText.Length - 1)

                pWdoc.Application.Selection.Text = pDS.Tables(tableName).Rows(0) _
                                                                       (oldText).ToString


                pWdoc.Application.Selection.End = 0
            End If

            res2 = pWdoc.Application.Selection.Find.Execute(FindText:="$[")

        Loop


    End Sub

    Public Shared Sub FusionWordRange(ByRef pRange As Range, ByVal pDS As DataSet)
        Dim pWdoc As Document = pRange.Document

        FusionWordFromTo(pWdoc, pDS, pRange.Start, pRange.End)

    End Sub
    Public Shared Sub FusionWordFromTo(ByRef pWdoc As Document, ByVal pDS As DataSet, ByVal pStart As Integer, ByVal pEnd As Integer)
        Dim realStart, realEnd As Integer
        Dim oldText As String
        Dim res2 As Boolean
        Dim resClose As Boolean
        Dim currentCol As Integer
        realEnd = pEnd
        Dim pRange As Range = pWdoc.Range(pStart, realEnd)
        Dim realDebutForeach As Integer

        'search for foreach blocks
        Do While pRange.Find.Execute(FindText:="<FOREACH:")
            '=========================================================
            'get cursor start position
            realStart = pRange.Start
            realDebutForeach = realStart
            pRange.End = realEnd

            If pRange.Find.Execute(FindText:=">") Then

                pRange.Start = realStart

                Dim foreachTable As String
                'get table to loop on in foreach
                foreachTable = Mid(pRange.Text, Len("<FOREACH:") + 1, pRange.Text.Length - Len("<FOREACH:") - 1)

                'search for corresponding next
                Dim maxFind As Integer
                maxFind = pRange.End

                pRange = pWdoc.Range(pRange.End, realEnd)
                realStart = pRange.Start
                pRange.End = realEnd

                If pRange.Find.Execute(FindText:="<NEXT:" & foreachTable & ">") Then
                    'get good Start End for following block
                    Dim newEnd As Integer
                    Dim newStart As Integer
                    Dim foreachLength As Integer
                    newStart = pRange.Start
                    newEnd = pRange.End
                    foreachLength = newStart - maxFind

                    pRange = pWdoc.Range(maxFind, newStart)

                    'next remove length difference, shift Words in foreach block
                    Dim addedSpaces As Integer

                    ' The placeholder table is named after the number of tables, so a nested
                    ' block gets a name of its own ("FOREACH2" inside "FOREACH1").
                    Dim foreachName As String = "FOREACH" & pDS.Tables.Count
                    ' Each placeholder renamed from "$[table." to "$[FOREACHn." changes length by
                    ' this amount, e.g. table "Orders" (6 chars) in "FOREACH2" gives 8 - 6 = 2
                    ' extra characters per match, so the block end and region end shift by it.
                    addedSpaces = Len(foreachName) - Len(foreachTable)
                    Dim res As Boolean = True

                    Do Until res = False

                        res = pRange.Find.Execute(FindText:="$[" & foreachTable & ".", _
                                                  ReplaceWith:="$[" & foreachName & ".")

                        If res Then
                            newStart = newStart + addedSpaces
                            newEnd = newEnd + addedSpaces
                            realEnd = realEnd + addedSpaces
                        End If


                        ' Find moved the range onto the replaced text; cap its end at the block
                        ' body so the next search stays inside it.
                        pRange.End = newStart
                    Loop

                    'set and copy block for further loops
                    pRange.SetRange(maxFind, newStart)

                    ' The renamed body goes to the system clipboard; every row iteration below
                    ' pastes from it.
                    pRange.Copy()


                    'purge all in block foreach content

                    pRange.SetRange(realDebutForeach, newEnd)
                    pRange.Text = ""

                    For i As Integer = 0 To pDS.Tables(foreachTable).Rows.Count - 1
                        pRange.Paste()
                        ' Collapse to the end of the pasted copy so the next row is appended after
                        ' it.
                        pRange.SetRange(pRange.End, pRange.End)
                    Next

                    ' The copies are merged once all are pasted, from the last to the first: a
                    ' nested block puts its own body on the clipboard, and the copies not merged
                    ' yet keep their places.
                    pRange.SetRange(realDebutForeach, pRange.End)
                    For i As Integer = pDS.Tables(foreachTable).Rows.Count - 1 To 0 Step -1

                        'and recursive call on it

                        ' A one-row table named foreachName holds only row i, so "$[FOREACHn.col]"
                        ' (read from Rows(0)) yields this row; it is removed after each pass so
                        ' the next Add finds the name free.
                        Dim foreachTable2 As DataTable = pDS.Tables(foreachTable).Clone
                        foreachTable2.TableName = foreachName
                        foreachTable2.Namespace = "FOREACH"
                        pDS.Tables.Add(foreachTable2)
                        pDS.Tables(foreachName).ImportRow(pDS.Tables(foreachTable).Rows(i))

                        FusionWordFromTo(pWdoc, pDS, realDebutForeach + i * (newStart - maxFind), realDebutForeach + (i + 1) * (newStart - maxFind))

                        pDS.Tables.Remove(foreachName)
                    Next

                    'modify realEnd with results doc increments
                    realEnd = realEnd + (pRange.End - newEnd)

                Else
                    ' A block without its <NEXT:table> (or a tag without ">") stays as it is and
                    ' ends the search for blocks, which would otherwise find it again forever.
                    Exit Do
                End If
            Else
                Exit Do
            End If

            If realEnd > pWdoc.Characters.Last.End Then
                realEnd = pWdoc.Characters.Last.End
            End If

            ' Rescan from the start; the markers just handled were deleted and will not match
            ' again.
            pRange = pWdoc.Range(pStart, realEnd)
        Loop


        pRange = pWdoc.Range(pStart, realEnd)
        res2 = pRange.Find.Execute(FindText:="$[")

        Do Until res2 = False


            realStart = pRange.Start
            ' Find shrank the range to "$["; reopen it to the region end before seeking "]".
            pRange.End = realEnd
            resClose = pRange.Find.Execute(FindText:="]")

            If resClose Then
                pRange.Start = realStart
                oldText = pRange.Text
                'get table corresponding
                Dim tableName As String
                ' "$[Orders.Total]": table is Mid from 3 for 9 - 3 = 6 ("Orders"); column is
                ' "Total]" minus its last character.
                tableName = Mid(oldText, 3, InStr(oldText, ".", ) - 3)
                oldText = Mid(oldText, InStr(oldText, ".", ) + 1)
                'get column corresponding
                oldText = Left(oldText, oldText.Length - 1)

                'replace by value

                'get length of original text in the table
                currentCol = pRange.Text.Length

                ' An unknown table, an empty table or an unknown column leaves the placeholder
                ' text as it is.
                If pDS.Tables(tableName) IsNot Nothing Then
                    If pDS.Tables(tableName).Rows.Count > 0 Then
                        If pDS.Tables(tableName).Columns.Contains(oldText) Then
                            pRange.Text = pDS.Tables(tableName).Rows(0)(oldText).ToString
                        End If
                    End If
                End If
                Dim nbCaractére As Integer
                If pRange.Text Is Nothing Then
                    nbCaractére = 0
                Else
                    nbCaractére = pRange.Text.Length
                End If

                ' Region end follows the text change, e.g. "$[Orders.Total]" (15) replaced by
                ' "42.50" (5) moves it back by 10.
                realEnd = realEnd + (nbCaractére - currentCol)

                'expand range
                If realEnd > pRange.End Then
                    pRange = pWdoc.Range(pRange.End, realEnd)
                Else
                    ' No region left after this value; a one-character range at the end is
                    ' searched instead.
                    pRange = pWdoc.Range(realEnd - 1, realEnd)


                End If

                res2 = pRange.Find.Execute(FindText:="$[")
            Else
                res2 = False
            End If

        Loop

    End Sub

End Class
