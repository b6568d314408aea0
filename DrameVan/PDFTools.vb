' Converts files to PDF through the PDFCreator COM component, with Word documents optionally
' routed through Word automation. ConvertFile sends .doc and .docx files to Word2PDF, which either
' prints from Word or lets PDFCreator print the file directly; other files go to PDFCreator's own
' file conversion. All paths share one PDFCreator instance created in the shared constructor,
' along with shared fields for the saved default printer, a completion flag and the last error.
' Most failures return False and fill the LastError fields; the Word_only method throws instead.
Imports Word = Microsoft.Office.Interop.Word
Imports PDFCreator

'******************************************************************************************
' PDFTools
'------------------------------------------------------------------------------------------
'Classe centralisant les outils traitant de documents PDF
'******************************************************************************************

Public Class PDFTools

    ''' <summary>
    ''' Selects how a Word document becomes a PDF; ConvertFile forces PDFCreator's generic file
    ''' conversion even for .doc and .docx.
    ''' </summary>
    Public Enum enWordConversionMethod
        ConvertFile
        Direct_to_PDFCreator
        Word_to_PDFCreator
        Word_only
    End Enum

    '*************************************************************************************************
    ' PDF Creator
    '*************************************************************************************************

    Public Shared WithEvents oPDFCreator As clsPDFCreator

    ''' <summary>
    ''' Holds the result of cStart from the shared constructor.
    ''' </summary>
    Public Shared ReadOnly Property Started() As Boolean
    ''' <summary>
    ''' Each failing call overwrites these fields and successful calls leave them untouched, so they
    ''' describe the most recent failure, not necessarily the latest call. LastErrorCode holds
    ''' PDFCreator's error number as text, or "1" when a .NET exception was caught.
    ''' </summary>
    Public Shared LastErrorCode As String
    Public Shared LastErrorDescription As String
    Public Shared LastErrorSource As String

    ''' <summary>
    ''' Holds the printer that was the default before a conversion switched to PDFCreator; the
    ''' restore paths read it back.
    ''' </summary>
    Private Shared _DefaultPrinter As String
    ''' <summary>
    ''' Completion flag for Word2PDF_Direct. It is cleared before printing and set by the ready and
    ''' error handlers, which ends the wait loop.
    ''' </summary>
    Private Shared _WorkFinished As Boolean

    ''' <summary>
    ''' Runs once, before the class is first used, so every method finds oPDFCreator already created
    ''' and started.
    ''' </summary>
    Shared Sub New()
        ' Attention : on ne doit pas avoir de Event dans ce module !!!
        ' PDFCreator est un composant Com et la gestion des événements COM ne se passe pas super bien....

        ' PDF Creator
        oPDFCreator = New clsPDFCreator
        _Started = False
        _WorkFinished = True
        _Started = oPDFCreator.cStart("/NoProcessingAtStartup", False)
    End Sub

    '*************************************************************************************************
    '
    '*************************************************************************************************
    Public Shared Function ConvertFile(ByVal pSourceFile As String, ByVal pDestinationFile As String, Optional ByVal pWordMethodConversion As enWordConversionMethod = enWordConversionMethod.Direct_to_PDFCreator) As Boolean
        ' The extension test is case-sensitive, so "REPORT.DOC" goes to cConvertFile rather than
        ' to Word.
        If (pSourceFile.EndsWith(".doc") Or pSourceFile.EndsWith(".docx")) AndAlso pWordMethodConversion <> enWordConversionMethod.ConvertFile Then
            Return Word2PDF(pSourceFile, pDestinationFile, pWordMethodConversion)
        Else
            ' Convert file
            oPDFCreator.cErrorClear()
            ' Because cErrorClear runs just before this call, any nonzero cError.Number below
            ' comes from this conversion.
            oPDFCreator.cConvertFile(pSourceFile, pDestinationFile, "")

            If oPDFCreator.cError.Number() = 0 Then
                Return True
            Else
                With oPDFCreator.cError
                    LastErrorCode = .Number
                    LastErrorDescription = .Description
                    ' Records the call and its arguments, for example "ConvertFile(a.txt,b.pdf)".
                    LastErrorSource = String.Concat("ConvertFile(", pSourceFile, ",", pDestinationFile, ")")
                End With
                Return False
            End If
        End If

    End Function

    ''' <summary>
    ''' When the method is ConvertFile, no case matches and the function returns the default False
    ''' without setting any error field.
    ''' </summary>
    Public Shared Function Word2PDF(ByVal pSourceFile As String, ByVal pDestinationFile As String, Optional ByVal pMethode As enWordConversionMethod = enWordConversionMethod.Direct_to_PDFCreator) As Boolean
        ' Cf. PDF Creator français page 13...

        Select Case pMethode
            Case enWordConversionMethod.Word_to_PDFCreator
                Return Word2PDF_WithWord(pSourceFile, pDestinationFile)
            Case enWordConversionMethod.Direct_to_PDFCreator
                Return Word2PDF_Direct(pSourceFile, pDestinationFile)
            Case enWordConversionMethod.Word_only
                Throw New Exception("enWordConversionMethod.Word_only n'est pas encore implémenté.")
        End Select

    End Function
    '*************************************************************************************************
    '
    '*************************************************************************************************
    Public Shared Function Word2PDF_WithWord(ByVal pSourceFile As String, ByVal pDestinationFile As String) As Boolean
        ' Word is started and shown for each call, then quit once the result is known.
        Dim tWordApp As New Word.Application
        tWordApp.Visible = True

        Dim tWordDocs As Word.Documents = tWordApp.Documents()
        ' The third argument of Documents.Open is ReadOnly, so the source document is opened
        ' read-only.
        Dim tDoc As Word.Document = tWordDocs.Open(pSourceFile, , True)

        ' The result is stored in the function name so that Close and Quit still run before
        ' returning; the overload catches its own exceptions.
        Word2PDF_WithWord = Word2PDF_WithWord(tDoc, pDestinationFile)
        tDoc.Close()

        tWordApp.Quit()
    End Function
    ''' <summary>
    ''' Prints an open Word document to the PDFCreator printer with autosave aimed at
    ''' pDestinationFile. It then waits for the print queue to empty and checks that the file
    ''' exists.
    ''' </summary>
    Public Shared Function Word2PDF_WithWord(ByVal pDoc As Word.Document, ByVal pDestinationFile As String) As Boolean
        Try
            '.. Set Autosave Options
            Dim tOptions As clsPDFCreatorOptions = oPDFCreator.cOptions
            With tOptions
                ' Autosave splits the destination path, so "C:\out\a.pdf" gives directory "C:\out"
                ' and file name "a.pdf".
                .UseAutosave = 1
                .UseAutosaveDirectory = 1
                .AutosaveDirectory = IO.Path.GetDirectoryName(pDestinationFile)
                .AutosaveFilename = IO.Path.GetFileName(pDestinationFile)
                .AutosaveFormat = 0 ' PDF
            End With
            oPDFCreator.cOptions = tOptions

            '.. Write PDF-Options in Windows Registry
            oPDFCreator.cClearCache()

            ' Holds the print server stopped while Word spools the job. It is released only after
            ' PrintOut, so the queued job is processed after the options and printer are in place.
            oPDFCreator.cPrinterStop = True

            '.. Save actual Defaultprinter 
            _DefaultPrinter = oPDFCreator.cDefaultPrinter

            ' On demande à Word d'imprimer sur PDF Creator
            pDoc.Application.ActivePrinter = "PDFCreator"
            pDoc.Application.PrintPreview = False

            '.. Print the document
            pDoc.PrintOut()

            '.. Start Printserver
            oPDFCreator.cPrinterStop = False

            '.. Check if a Printjob is waiting (OR you have to wait until File is created 
            'in your Target-Folder)
            System.Threading.Thread.Sleep(1000)
            ' After a one-second pause for the job to reach the queue, this polls every 100 ms
            ' while jobs remain, with no time limit. DoEvents keeps the message loop running
            ' during the wait.
            Do While oPDFCreator.cCountOfPrintjobs > 0
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(100)
            Loop

            ' Success is judged only by the output file existing.
            If IO.File.Exists(pDestinationFile) Then
                Return True
            Else
                LastErrorCode = oPDFCreator.cError.Number
                LastErrorDescription = oPDFCreator.cError.Description
                LastErrorSource = ""
                Return False
            End If
        Catch ex As Exception
            ' Any exception yields code "1", with the .NET message and stack trace in place of
            ' PDFCreator's error.
            LastErrorCode = 1
            LastErrorDescription = ex.Message
            LastErrorSource = ex.StackTrace
            Return False
        End Try


    End Function

    '*************************************************************************************************
    '
    '*************************************************************************************************
    Public Shared Function Word2PDF_Direct(ByVal pSourceFile As String, ByVal pDestinationFile As String) As Boolean
        ' Tracks whether _DefaultPrinter was captured during this call. The Catch block then
        ' restores the printer only from a value saved now, not one left by an earlier call.
        Dim tPrinterSaved As Boolean = False
        Try
            ' Début par la méthode français de PDF Creator !

            'Set default printer to PDFCreator and 
            'Set AutoSave options. 

            'PrinterStop neaded to control if Printserver is running.
            Dim s As clsPDFCreatorOptions = oPDFCreator.cOptions
            oPDFCreator.cClearCache()
            'Save options
            With s
                .UseAutosave = 1
                .UseAutosaveDirectory = 1
                .AutosaveDirectory = IO.Path.GetDirectoryName(pDestinationFile)
                .AutosaveFilename = IO.Path.GetFileName(pDestinationFile)
                .AutosaveFormat = 0 ' PDF
            End With

            'Write options back to PDFCreator
            oPDFCreator.cOptions = s

            'Clear Options Cache and ask PDFCreator to update
            oPDFCreator.cClearCache()

            ' Unlike the Word path, the print server runs before printing. The loop below waits
            ' for cPrinterStop to become True again or for _WorkFinished.
            oPDFCreator.cPrinterStop = False

            _WorkFinished = False

            'Selecting PDFCreator as your standard printer
            _DefaultPrinter = oPDFCreator.cDefaultPrinter
            tPrinterSaved = True
            oPDFCreator.cDefaultPrinter = "PDFCreator"

            oPDFCreator.cPrintFile(pSourceFile)

            'Wait until the print job has finished or the wait expires.
            Dim iCount As Integer = 50
            ' Runs at most 50 passes of 100 ms, about five seconds, and exits early once the ready
            ' or error handler sets cPrinterStop or _WorkFinished. If the file is not written
            ' within that time, the existence check below fails.
            Do Until oPDFCreator.cPrinterStop = True OrElse _WorkFinished OrElse iCount <= 0
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(100)
                iCount -= 1
            Loop

            '.. Now we restore the default printer
            oPDFCreator.cDefaultPrinter = _DefaultPrinter

            ' cClose runs on both outcomes before returning.
            If IO.File.Exists(pDestinationFile) Then
                oPDFCreator.cClose()
                Return True
            Else
                LastErrorCode = oPDFCreator.cError.Number
                LastErrorDescription = oPDFCreator.cError.Description
                LastErrorSource = ""

                oPDFCreator.cClose()
                Return False
            End If

        Catch ex As Exception
            LastErrorCode = 1
            LastErrorDescription = ex.Message
            LastErrorSource = ex.StackTrace
            ' Restores the printer only if it was switched during this call. The inner Try
            ' swallows any failure so the caught exception's details stay in the error fields.
            If tPrinterSaved Then
                Try
                    oPDFCreator.cDefaultPrinter = _DefaultPrinter
                Catch
                End Try
            End If
            Return False
        End Try
    End Function

    '*************************************************************************************************
    '
    '*************************************************************************************************

    Private Shared Sub oPDFCreator_eReady()
        ' Marks the job done; either flag ends the wait loop in Word2PDF_Direct.
        oPDFCreator.cPrinterStop = True
        _WorkFinished = True
    End Sub

    Private Shared Sub oPDFCreator_eError()
        ' Records PDFCreator's error and puts back the saved default printer. It then sets the
        ' same flags as the ready handler so the wait ends at once.
        LastErrorCode = oPDFCreator.cError.Number
        LastErrorDescription = oPDFCreator.cError.Description
        oPDFCreator.cDefaultPrinter = _DefaultPrinter
        oPDFCreator.cPrinterStop = True
        _WorkFinished = True
    End Sub
End Class
