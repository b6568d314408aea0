Imports System.IO
Imports System.Linq
Imports DrameVan
Imports UglyToad.PdfPig
Imports Word = Microsoft.Office.Interop.Word
Imports Xunit

' PDFTools' conversions through the PDFCreator printer stand-in (and the Word stand-in for .docx).
Public Class PDFToolsTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder in the temp path, named with a new GUID in "N" form
    ''' (no dashes), so parallel tests never share files.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "pdftools-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deleting recursively removes every source and PDF the test wrote. xUnit disposes each
        ' test instance, so this runs after every test.
        Directory.Delete(_dir, True)
    End Sub

    ' Writes the source: a .docx through the Word stand-in, any other file as text.
    Private Function Source(name As String, text As String) As String
        Dim file = Path.Combine(_dir, name)
        ' The format is chosen by extension alone, and the match is case-sensitive: "a.DOCX" would
        ' be written as plain text.
        If name.EndsWith(".docx") Then
            Dim app As New Word.Application
            Dim doc = app.Documents.Add()
            doc.Range().Text = text
            doc.SaveAs(file)
            app.Quit()
        Else
            IO.File.WriteAllText(file, text)
        End If
        Return file
    End Function

    Private Shared Function PdfText(file As String) As String
        Using d = PdfDocument.Open(file)
            ' Each page's text is joined with spaces, so a Contains check can find text on any
            ' page.
            Return String.Join(" ", d.GetPages().Select(Function(p) p.Text))
        End Using
    End Function

    <Fact>
    Public Sub ConvertFile_TextFile()
        Dim dst = Path.Combine(_dir, "note.pdf")
        ' vbCrLf splits the source into two lines. Each line is checked on its own, so the test
        ' does not depend on how the line break appears in the PDF text.
        Assert.True(PDFTools.ConvertFile(Source("note.txt", "Contrat de location n° 42" & vbCrLf & "Matériel : nacelle"), dst))
        Assert.Contains("Contrat de location n° 42", PdfText(dst))
        Assert.Contains("Matériel : nacelle", PdfText(dst))
    End Sub

    <Theory>
    <InlineData(PDFTools.enWordConversionMethod.ConvertFile)>
    <InlineData(PDFTools.enWordConversionMethod.Direct_to_PDFCreator)>
    <InlineData(PDFTools.enWordConversionMethod.Word_to_PDFCreator)>
    Public Sub ConvertFile_WordDocument(method As PDFTools.enWordConversionMethod)
        Dim dst = Path.Combine(_dir, "contrat.pdf")
        ' vbCr is Word's paragraph mark, so the document gets two paragraphs.
        Assert.True(PDFTools.ConvertFile(Source("contrat.docx", "Avenant au contrat" & vbCr & "Durée : 48 mois"), dst, method))
        Assert.Contains("Avenant au contrat", PdfText(dst))
        Assert.Contains("Durée : 48 mois", PdfText(dst))
    End Sub

    <Fact>
    Public Sub ConvertFile_WordOnly_Throws()
        ' Assert.Throws(Of Exception) needs exactly Exception, not a subclass. The message must
        ' also name the method.
        Dim ex = Assert.Throws(Of Exception)(Sub() PDFTools.ConvertFile(Source("a.docx", "x"), Path.Combine(_dir, "a.pdf"), PDFTools.enWordConversionMethod.Word_only))
        Assert.Contains("Word_only", ex.Message)
    End Sub

    <Fact>
    Public Sub Word2PDF_WithWord_OpenDocument()
        Dim dst = Path.Combine(_dir, "ouvert.pdf")
        Dim app As New Word.Application
        Dim doc = app.Documents.Open(Source("ouvert.docx", "Bon de livraison"))
        ' The document is still open in the test's Word instance here; Quit comes only after the
        ' conversion returns.
        Assert.True(PDFTools.Word2PDF_WithWord(doc, dst))
        app.Quit()
        Assert.Contains("Bon de livraison", PdfText(dst))
    End Sub

    ' A missing source: the printer's error is kept and the conversion fails.
    <Theory>
    <InlineData("absent.txt", PDFTools.enWordConversionMethod.ConvertFile)>
    <InlineData("absent.docx", PDFTools.enWordConversionMethod.Direct_to_PDFCreator)>
    Public Sub ConvertFile_MissingSource_SetsLastError(name As String, method As PDFTools.enWordConversionMethod)
        ' The error fields are Shared, so they are reset first; otherwise a value left by an
        ' earlier test could satisfy the checks.
        PDFTools.LastErrorCode = Nothing
        PDFTools.LastErrorDescription = Nothing
        Dim dst = Path.Combine(_dir, "absent.pdf")
        Assert.False(PDFTools.ConvertFile(Path.Combine(_dir, name), dst, method))
        Assert.False(File.Exists(dst))
        ' A Nothing code falls back to "0", so the assert fails when no code was set as well as
        ' when it is "0".
        Assert.NotEqual("0", If(PDFTools.LastErrorCode, "0"))
        Assert.Contains(name, PDFTools.LastErrorDescription)
    End Sub
End Class
