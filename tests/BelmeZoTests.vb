Imports System.IO
Imports System.Text.RegularExpressions
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports Word = Microsoft.Office.Interop.Word
Imports Xunit

' BelmeZo's Word jobs on .docx files that the tests write, through the Word stand-in.
Public Class BelmeZoTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder, so the fixed modele.docx name cannot clash between
    ''' tests.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "belmezo-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' One Word application for each test, quit in Dispose.
    ''' </summary>
    Private ReadOnly _app As New Word.Application
    ''' <summary>
    ''' Path of the last .docx written, which Reread and the tests reopen.
    ''' </summary>
    Private _file As String

    Public Sub New()
        Directory.CreateDirectory(_dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Word is quit before the folder holding its files is deleted.
        _app.Quit()
        Directory.Delete(_dir, True)
    End Sub

    ' Writes a .docx, one paragraph per line, "{CODE|result}" being a field, and opens it.
    Private Function Docx(ParamArray lines() As String) As Word.Document
        _file = Path.Combine(_dir, "modele.docx")
        Using wd = WordprocessingDocument.Create(_file, WordprocessingDocumentType.Document)
            Dim body As New W.Body
            For Each line In lines
                Dim p As New W.Paragraph
                ' A capturing group makes Regex.Split keep the braces, so "a {X|y} b" gives "a ",
                ' "{X|y}" and " b"; the empty pieces at the ends are skipped below.
                For Each part In Regex.Split(line, "(\{[^}]*\})")
                    If part.StartsWith("{") Then
                        ' bits(0) is the field code and bits(1) its shown result, so each braced
                        ' part must hold a "|".
                        Dim bits = part.Trim("{"c, "}"c).Split("|"c)
                        p.AppendChild(New W.SimpleField(New W.Run(New W.Text(bits(1)))) With {.Instruction = bits(0)})
                    ElseIf part <> "" Then
                        ' Preserve keeps the spaces at the ends of a run such as " et "; without
                        ' it they could be lost.
                        p.AppendChild(New W.Run(New W.Text(part) With {.Space = SpaceProcessingModeValues.Preserve}))
                    End If
                Next
                body.AppendChild(p)
            Next
            wd.AddMainDocumentPart().Document = New W.Document(body)
        End Using
        Return _app.Documents.Open(_file)
    End Function

    ' Saves and closes the document, reopens the file and gives its paragraphs joined by "|".
    Private Function Reread(doc As Word.Document) As String
        ' Saving, closing and reopening makes the assertion read the file as written, not the
        ' document still in memory.
        doc.Save()
        doc.Close()
        ' Each paragraph ends with a carriage return: the last ones are trimmed and the rest
        ' become "|", so paragraphs "a" and "b" give "a|b".
        Return _app.Documents.Open(_file).Range.Text.TrimEnd(ChrW(13)).Replace(ChrW(13), "|")
    End Function

    ''' <summary>
    ''' A one-column table whose name is the table part of the $[TABLE.Column] marks, with one row
    ''' per value.
    ''' </summary>
    Private Shared Function Table(name As String, col As String, ParamArray values() As String) As DataTable
        Dim t As New DataTable(name)
        t.Columns.Add(col)
        For Each v In values
            t.Rows.Add(v)
        Next
        Return t
    End Function

    Private Shared Function Data(ParamArray tables() As DataTable) As DataSet
        Dim ds As New DataSet
        ds.Tables.AddRange(tables)
        Return ds
    End Function

    <Fact>
    Public Sub FindField_gives_the_index_of_the_field_by_its_code_or_0()
        Dim doc = Docx("Nom : {MERGEFIELD Nom |«Nom»}, ville : {MERGEFIELD Ville|«Ville»}")
        ' Fields are counted from 1: the Ville field is the second, even when the code is given
        ' with spaces around it.
        Assert.Equal(2, BelmeZo.BelmeZo.FindField(doc, " MERGEFIELD Ville "))
        Assert.Equal(0, BelmeZo.BelmeZo.FindField(doc, "MERGEFIELD Pays"))
    End Sub

    <Fact>
    Public Sub SetFieldValue_sets_the_result_of_every_field_with_that_code()
        Dim doc = Docx("{MERGEFIELD Nom|«Nom»} et {MERGEFIELD Nom|«Nom»} à {MERGEFIELD Ville|«Ville»}")
        BelmeZo.BelmeZo.SetFieldValue(doc, "MERGEFIELD Nom", "Dupont")
        Assert.Equal("Dupont et Dupont à «Ville»", Reread(doc))
        ' Ville is still the third field after the Nom results are set, so the two Nom fields are
        ' kept as fields.
        Assert.Equal(3, BelmeZo.BelmeZo.FindField(_app.Documents.Open(_file), "MERGEFIELD Ville"))
    End Sub

    <Fact>
    Public Sub SearchAndReplace_replaces_every_occurrence_whatever_the_case_and_the_selection()
        Dim doc = Docx("le chat et le Chat", "LE CHAT")
        ' The selection is moved past the first "chat", and every occurrence is still replaced,
        ' "Chat" and "CHAT" included.
        doc.Selection.Start = 12
        BelmeZo.BelmeZo.SearchAndReplace(doc, "chat", "chien")
        Assert.Equal("le chien et le chien|LE chien", Reread(doc))
    End Sub

    <Fact>
    Public Sub CopySelection_puts_the_selection_on_the_clipboard()
        Dim doc = Docx("abc def")
        ' Start 4 and End 7 select "def"; pasting it at 0 gives "defabc def".
        doc.Selection.Start = 4
        doc.Selection.End = 7
        BelmeZo.BelmeZo.CopySelection(doc)
        doc.Range(0, 0).Paste()
        Assert.Equal("defabc def", Reread(doc))
    End Sub

    <Fact>
    Public Sub FusionWord_fills_the_marks_from_the_first_row_and_repeats_FOREACH_blocks_per_row()
        ' Outside a block a mark takes the first row (Alpha); inside <FOREACH:CTR1> it repeats
        ' once per CTR1 row, and an OCRD mark there still takes Alpha.
        Dim doc = Docx("Client : $[OCRD.CardName]", "<FOREACH:CTR1>- $[CTR1.ItemCode] ($[OCRD.CardName])", "<NEXT:CTR1>Fin")
        BelmeZo.BelmeZo.FusionWord(doc, Data(Table("OCRD", "CardName", "Alpha", "Beta"), Table("CTR1", "ItemCode", "A1", "B2")))
        Assert.Equal("Client : Alpha|- A1 (Alpha)|- B2 (Alpha)|Fin", Reread(doc))
    End Sub

    <Fact>
    Public Sub FusionWordRange_merges_only_inside_the_range()
        Dim doc = Docx("$[T.A]", "$[T.A]", "$[T.A]")
        ' The first paragraph is 6 characters plus its return, so 7 to 14 covers only the second
        ' paragraph.
        BelmeZo.BelmeZo.FusionWordRange(doc.Range(7, 14), Data(Table("T", "A", "a")))
        Assert.Equal("$[T.A]|a|$[T.A]", Reread(doc))
    End Sub

    <Fact>
    Public Sub FusionWord_leaves_a_mark_whose_table_or_column_is_missing()
        ' An unknown table and an unknown column are both left as written.
        Dim doc = Docx("$[NOPE.A] $[T.Nope] $[T.A]")
        BelmeZo.BelmeZo.FusionWord(doc, Data(Table("T", "A", "a")))
        Assert.Equal("$[NOPE.A] $[T.Nope] a", Reread(doc))
    End Sub

    <Fact>
    Public Sub FusionWord_drops_a_FOREACH_block_over_an_empty_table()
        ' Over an empty table the block is removed with its paragraph break, so "Avant" runs into
        ' "après".
        Dim doc = Docx("Avant<FOREACH:L>- $[L.X]", "<NEXT:L>$[T.A]")
        BelmeZo.BelmeZo.FusionWord(doc, Data(Table("L", "X"), Table("T", "A", "après")))
        Assert.Equal("Avantaprès", Reread(doc))
    End Sub

    <Fact>
    Public Sub FusionWord_leaves_a_FOREACH_without_its_NEXT_and_still_fills_the_marks()
        ' <NEXT:M> does not close <FOREACH:L>, so both tags stay while the mark is still filled.
        Dim doc = Docx("<FOREACH:L>$[T.A]<NEXT:M>")
        BelmeZo.BelmeZo.FusionWord(doc, Data(Table("L", "X", "x"), Table("T", "A", "a")))
        Assert.Equal("<FOREACH:L>a<NEXT:M>", Reread(doc))
    End Sub

    <Fact>
    Public Sub FusionWord_repeats_nested_blocks_with_the_outer_row_inside()
        ' Each of the 2 outer rows repeats the inner block over 2 rows, with the outer row's X
        ' visible inside: four inner lines.
        Dim doc = Docx("<FOREACH:L>$[L.X] :", "<FOREACH:M>- $[M.Y]/$[L.X]", "<NEXT:M><NEXT:L>$[T.A]")
        BelmeZo.BelmeZo.FusionWord(doc, Data(Table("L", "X", "x1", "x2"), Table("M", "Y", "y1", "y2"), Table("T", "A", "fin")))
        Assert.Equal("x1 :|- y1/x1|- y2/x1|x2 :|- y1/x2|- y2/x2|fin", Reread(doc))
    End Sub

End Class
