// Stand-in of Microsoft Word's interop (Microsoft.Office.Interop.Word) for LocaOne: reading and
// writing a document's file as .docx with DocumentFormat.OpenXml, whatever its extension. The
// text, paragraphs, tabs, line breaks and fields (simple and complex: code and result) are kept;
// formatting is not. A file that is no zip package is read as plain text.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;

namespace Microsoft.Office.Interop.Word
{
    internal static class Docx
    {
        private class OpenField { public int Start = -1; public StringBuilder Code = new StringBuilder(); }

        internal static void Read(string path, Document doc)
        {
            StringBuilder text = new StringBuilder();
            List<Tuple<int, int, string>> fields = new List<Tuple<int, int, string>>();
            byte[] head = new byte[2];
            using (FileStream fs = File.OpenRead(path)) fs.Read(head, 0, 2);
            if (head[0] != 'P' || head[1] != 'K')
            {
                text.Append(File.ReadAllText(path).Replace("\r\n", "\r").Replace("\n", "\r"));
            }
            else
            {
                using (WordprocessingDocument wd = WordprocessingDocument.Open(path, false))
                    Walk(wd.MainDocumentPart.Document.Body, text, fields, new Stack<OpenField>());
            }
            // The text always ends in a paragraph mark, as a Word document does, so an empty file
            // or a plain-text file without a final line break gets one added here.
            if (text.Length == 0 || text[text.Length - 1] != '\r') text.Append('\r');
            doc.Main.Replace(0, 0, text.ToString());
            foreach (Tuple<int, int, string> f in fields) doc.FieldList.Add(new Field(doc.Main, f.Item1, f.Item2, f.Item3));
        }

        private static void Walk(OpenXmlElement e, StringBuilder text, List<Tuple<int, int, string>> fields, Stack<OpenField> open)
        {
            if (e is SimpleField)
            {
                int start = text.Length;
                foreach (OpenXmlElement c in e.ChildElements) Walk(c, text, fields, open);
                fields.Add(Tuple.Create(start, text.Length, ((SimpleField)e).Instruction?.Value ?? ""));
                return;
            }
            if (e is FieldChar)
            {
                FieldCharValues type = ((FieldChar)e).FieldCharType.Value;
                if (type == FieldCharValues.Begin) open.Push(new OpenField());
                else if (open.Count > 0 && type == FieldCharValues.Separate) open.Peek().Start = text.Length;
                else if (open.Count > 0 && type == FieldCharValues.End)
                {
                    OpenField f = open.Pop();
                    fields.Add(Tuple.Create(f.Start < 0 ? text.Length : f.Start, text.Length, f.Code.ToString()));
                }
                return;
            }
            if (e is FieldCode) { if (open.Count > 0) open.Peek().Code.Append(((FieldCode)e).Text); return; }
            if (e is Text) { text.Append(((Text)e).Text); return; }
            if (e is TabChar) { text.Append('\t'); return; }
            // Every Break becomes a vertical tab, Word's manual line-break character, whatever its
            // type. Word gives a page break as a form feed instead, so in this stub a page break
            // reads as a line break and is saved back as an ordinary line break.
            if (e is Break) { text.Append('\v'); return; }
            foreach (OpenXmlElement c in e.ChildElements) Walk(c, text, fields, open);
            if (e is Paragraph) text.Append('\r');
        }

        internal static void Write(string path, Document doc)
        {
            string all = doc.Main.Text(0, doc.Main.Length);
            List<Field> fields = new List<Field>(doc.FieldList);
            Body body = new Body();
            Paragraph p = new Paragraph();
            StringBuilder run = new StringBuilder();
            Action flush = () =>
            {
                if (run.Length > 0) p.AppendChild(new Run(new Text(run.ToString()) { Space = SpaceProcessingModeValues.Preserve }));
                run.Clear();
            };
            for (int i = 0; i <= all.Length; i++)
            {
                foreach (Field f in fields)
                    if (f.Result.End == i && f.Result.Start < i) { flush(); p.AppendChild(new Run(new FieldChar { FieldCharType = FieldCharValues.End })); }
                foreach (Field f in fields)
                    if (f.Result.Start == i)
                    {
                        flush();
                        p.AppendChild(new Run(new FieldChar { FieldCharType = FieldCharValues.Begin }));
                        p.AppendChild(new Run(new FieldCode(f.CodeStory.Text(0, f.CodeStory.Length)) { Space = SpaceProcessingModeValues.Preserve }));
                        p.AppendChild(new Run(new FieldChar { FieldCharType = FieldCharValues.Separate }));
                        if (f.Result.End == i) p.AppendChild(new Run(new FieldChar { FieldCharType = FieldCharValues.End }));
                    }
                if (i == all.Length) break;
                char c = all[i];
                if (c == '\r') { flush(); body.AppendChild(p); p = new Paragraph(); }
                else if (c == '\t') { flush(); p.AppendChild(new Run(new TabChar())); }
                else if (c == '\v') { flush(); p.AppendChild(new Run(new Break())); }
                else run.Append(c);
            }
            flush();
            if (p.HasChildren) body.AppendChild(p);
            using (WordprocessingDocument wd = WordprocessingDocument.Create(path, WordprocessingDocumentType.Document))
            {
                wd.AddMainDocumentPart().Document = new DocumentFormat.OpenXml.Wordprocessing.Document(body);
                wd.MainDocumentPart.Document.Save();
            }
        }
    }
}
