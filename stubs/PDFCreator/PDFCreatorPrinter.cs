// Stand-in of the PDFCreator virtual printer program (the COM server behind clsPDFCreator), for
// PDFTools (DrameVan): `New clsPDFCreator` creates this class (the CoClass of the interface).
// It keeps the printer's state (options, default printer, error) and works off its print queue:
// the files in <spool>/PDFCreator/ (<spool> = env PRINT_SPOOL_DIR, else <temp>/print-spool), where
// the Word stand-in's PrintOut and cPrintFile put the jobs. Each job, and each cConvertFile, is
// written as a PDF of the source's text (a Word document's text through the Word stand-in, any
// other file as text) with PdfPig; then it raises eReady, or sets cError and raises eError.
namespace PDFCreator
{
    using System;
    using System.IO;
    using System.Linq;
    using System.Text.RegularExpressions;
    using Word = Microsoft.Office.Interop.Word;
    using UglyToad.PdfPig.Core;
    using UglyToad.PdfPig.Writer;

    public class PDFCreatorPrinter : clsPDFCreator
    {
        private const string PrinterName = "PDFCreator";
        // The font the text is set in (Debian's package fonts-dejavu-core).
        private const string FontFile = "/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf";

        private Options _options = new Options();   // as set through cOptions
        private Options _active = new Options();    // in force since the last cClearCache
        private readonly Error _error = new Error();
        private bool _stopped;
        private string _defaultPrinter = Environment.GetEnvironmentVariable("PRINTER") ?? "";

        public event __clsPDFCreator_eReadyEventHandler eReady;
        public event __clsPDFCreator_eErrorEventHandler eError;

        public bool cStart(string Params = null, bool ForceInitialize = false)
        {
            _stopped = (Params ?? "").IndexOf("/NoProcessingAtStartup", StringComparison.OrdinalIgnoreCase) >= 0;
            return true;
        }

        public bool cClose() { return true; }

        public void cErrorClear() { _error.Set(0, ""); }

        public clsPDFCreatorError cError { get { return _error; } }

        public clsPDFCreatorOptions cOptions
        {
            get { return _options.Copy(); }
            set { _options = ((Options)value).Copy(); }
        }

        public void cClearCache() { _active = _options.Copy(); }

        public bool cPrinterStop
        {
            get { return _stopped; }
            set { _stopped = value; if (!value) Process(); }
        }

        public string cDefaultPrinter
        {
            get { return _defaultPrinter; }
            set { _defaultPrinter = value; }
        }

        // A running printer has worked off its queue by the time it is asked.
        public int cCountOfPrintjobs { get { Process(); return Jobs().Length; } }

        /// <summary>Queues a copy of the file as a print job; it is saved at the autosave path once the printer runs.</summary>
        public void cPrintFile(string filename)
        {
            try
            {
                Directory.CreateDirectory(SpoolDir);
                string job = Path.Combine(SpoolDir, DateTime.Now.ToString("yyyyMMddHHmmssfff") + "-" + Guid.NewGuid().ToString("N").Substring(0, 8) + "-" + Path.GetFileName(filename));
                File.Copy(filename, job + ".part");
                File.Move(job + ".part", job);
            }
            catch (Exception ex)
            {
                Fail(2, "The file '" + filename + "' can't be read: " + ex.Message);
                return;
            }
            Process();
        }

        /// <summary>Converts the file to the output file at once, whatever the queue.</summary>
        public void cConvertFile(string InputFilename, string OutputFilename, string SubFormat = "")
        {
            Convert(InputFilename, OutputFilename);
        }

        private static string SpoolDir
        {
            get
            {
                string spool = Environment.GetEnvironmentVariable("PRINT_SPOOL_DIR");
                return Path.Combine(string.IsNullOrEmpty(spool) ? Path.Combine(Path.GetTempPath(), "print-spool") : spool, PrinterName);
            }
        }

        // The jobs waiting, oldest first (a job being written ends in .part).
        private static string[] Jobs()
        {
            if (!Directory.Exists(SpoolDir)) return new string[0];
            return Directory.GetFiles(SpoolDir).Where(f => !f.EndsWith(".part")).OrderBy(f => f, StringComparer.Ordinal).ToArray();
        }

        // Works off the queue while the printer runs (a handler of eReady may stop it).
        private void Process()
        {
            string job;
            while (!_stopped && (job = Jobs().FirstOrDefault()) != null)
            {
                if (_active.UseAutosave == 0 || _active.UseAutosaveDirectory == 0 || _active.AutosaveFormat != 0)
                    Fail(3, "Print job '" + job + "': no autosave to a PDF file is set.");
                else
                    Convert(job, Path.Combine(_active.AutosaveDirectory, _active.AutosaveFilename));
                File.Delete(job);
            }
        }

        private void Convert(string source, string destination)
        {
            string text;
            try
            {
                text = ReadText(source);
            }
            catch (Exception ex)
            {
                Fail(2, "The file '" + source + "' can't be read: " + ex.Message);
                return;
            }
            try
            {
                File.WriteAllBytes(destination, WritePdf(text));
            }
            catch (Exception ex)
            {
                Fail(4, "The file '" + destination + "' can't be written: " + ex.Message);
                return;
            }
            if (eReady != null) eReady();
        }

        private void Fail(int number, string description)
        {
            _error.Set(number, description);
            if (eError != null) eError();
        }

        private static string ReadText(string source)
        {
            if (!Regex.IsMatch(source, @"\.(doc|docx|docm|dot|dotx|rtf)$", RegexOptions.IgnoreCase)) return File.ReadAllText(source);
            Word.Application word = new Word.Application();
            try
            {
                Word.Document doc = word.Documents.Open(source, null, true);
                return doc.Range().Text;
            }
            finally
            {
                word.Quit();
            }
        }

        // A4 pages, 10 pt lines, wrapped at about 90 characters.
        private static byte[] WritePdf(string text)
        {
            var builder = new PdfDocumentBuilder();
            var font = builder.AddTrueTypeFont(File.ReadAllBytes(FontFile));
            PdfPageBuilder page = null;
            double y = 0;
            // Word ends a paragraph with \r, a line with \v and a page with \f; other control characters have no glyph.
            foreach (string paragraph in text.Replace("\r\n", "\n").Split('\n', '\r', '\v', '\f'))
            {
                string rest = Regex.Replace(paragraph.Replace("\t", "    "), @"[\x00-\x1F]", "");
                do
                {
                    string line = rest;
                    if (line.Length > 90)
                    {
                        int cut = line.LastIndexOf(' ', 90);
                        line = line.Substring(0, cut > 0 ? cut : 90);
                    }
                    rest = rest.Substring(line.Length).TrimStart(' ');
                    if (page == null || y < 50)
                    {
                        page = builder.AddPage(UglyToad.PdfPig.Content.PageSize.A4);
                        y = 792;
                    }
                    if (line.Length > 0) page.AddText(line, 10, new PdfPoint(50, y), font);
                    y -= 14;
                } while (rest.Length > 0);
            }
            if (page == null) builder.AddPage(UglyToad.PdfPig.Content.PageSize.A4);
            return builder.Build();
        }

        private class Options : clsPDFCreatorOptions
        {
            public int UseAutosave { get; set; }
            public int UseAutosaveDirectory { get; set; }
            public string AutosaveDirectory { get; set; }
            public string AutosaveFilename { get; set; }
            public int AutosaveFormat { get; set; }

            public Options Copy() { return (Options)MemberwiseClone(); }
        }

        private class Error : clsPDFCreatorError
        {
            public int Number { get; private set; }
            public string Description { get; private set; }

            public void Set(int number, string description) { Number = number; Description = description; }
        }
    }
}
