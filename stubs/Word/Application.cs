// Stand-in of Microsoft Word's interop (Microsoft.Office.Interop.Word) for LocaOne: the
// application, its documents and printing, as BelmeZo, PDFTools and the program call them.
// A document is its text as Word's character positions see it, read from and written to a .docx
// file (DocumentFormat.OpenXml) whatever the file's extension; a file that is no .docx package is
// opened as plain text, as Word does. PrintOut sends a job to the active printer: the document is
// written as a .docx file into <spool>/<printer name>/, where <spool> is the environment variable
// PRINT_SPOOL_DIR, else <temp folder>/print-spool.
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    // "New Word.Application" creates an ApplicationClass, as with the real interop (C# needs
    // ComImport and a Guid for that; this Guid is this stand-in's own).
    [ComImport, Guid("3AFEEE27-0412-4E9E-BF7E-BA361133885D"), CoClass(typeof(ApplicationClass))]
    public interface Application
    {
        Documents Documents { get; }
        Document ActiveDocument { get; }
        Selection Selection { get; }
        bool Visible { get; set; }
        string ActivePrinter { get; set; }
        bool PrintPreview { get; set; }
        void Quit();
    }

    public class ApplicationClass : Application
    {
        internal Document Active;

        // The Word instances started and not quit, as the person sees them on the screen.
        public static readonly List<ApplicationClass> Running = new List<ApplicationClass>();

        public ApplicationClass() { Documents = new Documents(this); Running.Add(this); }

        public Documents Documents { get; private set; }
        public bool Visible { get; set; }
        public string ActivePrinter { get; set; } = "Default";
        public bool PrintPreview { get; set; }

        // The selection of the active document (the last one opened or added).
        public Selection Selection { get { return ActiveDocument.Selection; } }

        public Document ActiveDocument
        {
            get
            {
                if (Active == null) throw new COMException("This command is not available because no document is open.");
                return Active;
            }
        }

        // Closes every open document without saving it.
        public void Quit()
        {
            foreach (Document d in Documents.List.ToArray()) d.Close();
            Running.Remove(this);
        }
    }

    public class Documents
    {
        private readonly ApplicationClass _app;
        internal readonly List<Document> List = new List<Document>();

        internal Documents(ApplicationClass app) { _app = app; }

        public Document Open(object FileName, object ConfirmConversions = null, object ReadOnly = null)
        {
            string path = FileName.ToString();
            if (!File.Exists(path)) throw new COMException("Sorry, we couldn't find your file. (" + path + ")");
            Document d = new Document(_app, path, ReadOnly != null && Convert.ToBoolean(ReadOnly));
            Docx.Read(path, d);
            return Add(d);
        }

        // A new empty document, with no file until SaveAs.
        public Document Add()
        {
            Document d = new Document(_app, null, false);
            d.Main.Replace(0, 0, "\r");
            return Add(d);
        }

        private Document Add(Document d)
        {
            List.Add(d);
            _app.Active = d;
            return d;
        }
    }

    public class Document
    {
        private readonly ApplicationClass _app;
        private string _path;
        private readonly bool _readOnly;
        internal readonly Story Main;
        internal readonly List<Field> FieldList = new List<Field>();

        internal Document(ApplicationClass app, string path, bool readOnly)
        {
            _app = app;
            _path = path;
            _readOnly = readOnly;
            Main = new Story(this);
            Selection = new Selection(Main);
        }

        public Application Application { get { return _app; } }
        public Selection Selection { get; private set; }
        public Fields Fields { get { return new Fields(this); } }
        public Characters Characters { get { return new Characters(Main); } }

        // Range() is the whole document; Range(Start, End) the text between two positions.
        public Range Range(object Start = null, object End = null)
        {
            return new Range(Main, Start == null ? 0 : Convert.ToInt32(Start),
                             End == null ? Main.Length : Convert.ToInt32(End));
        }

        public void Save()
        {
            if (_path == null) throw new COMException("The document has no file name yet: use SaveAs.");
            if (_readOnly) throw new COMException("This document was opened read-only: use SaveAs.");
            Docx.Write(_path, this);
        }

        public void SaveAs(object FileName)
        {
            _path = FileName.ToString();
            Docx.Write(_path, this);
        }

        // SaveChanges True or -1 (wdSaveChanges) saves first; by default the changes are dropped.
        public void Close(object SaveChanges = null)
        {
            if (SaveChanges != null && (SaveChanges is bool ? (bool)SaveChanges : Convert.ToInt32(SaveChanges) == -1)) Save();
            _app.Documents.List.Remove(this);
            if (_app.Active == this) _app.Active = _app.Documents.List.Count > 0 ? _app.Documents.List[_app.Documents.List.Count - 1] : null;
        }

        // Prints to the application's ActivePrinter: the job is the document as a .docx file in
        // the printer's spool folder (see the top of this file), written whole before it appears.
        public void PrintOut()
        {
            string spool = Environment.GetEnvironmentVariable("PRINT_SPOOL_DIR");
            if (string.IsNullOrEmpty(spool)) spool = Path.Combine(Path.GetTempPath(), "print-spool");
            string dir = Path.Combine(spool, _app.ActivePrinter);
            Directory.CreateDirectory(dir);
            string name = _path == null ? "Document" : Path.GetFileNameWithoutExtension(_path);
            string job = Path.Combine(dir, DateTime.Now.ToString("yyyyMMddHHmmssfff") + "-" + Guid.NewGuid().ToString("N").Substring(0, 8) + "-" + name + ".docx");
            Docx.Write(job + ".part", this);
            File.Move(job + ".part", job);
        }
    }
}
