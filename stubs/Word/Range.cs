// Stand-in of Microsoft Word's interop (Microsoft.Office.Interop.Word) for LocaOne: the text model
// of a document. A story is text with Word's character positions (each paragraph ends with "\r",
// so the last character of a document is its last paragraph mark); ranges and the selection are
// live positions in it, moved by every edit as Word moves them; fields keep their code apart and
// their result in the text. Find, Replacement, Copy and Paste (through a clipboard of this
// stand-in, shared by the whole process) work on it.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;

namespace Microsoft.Office.Interop.Word
{
    public enum WdCollapseDirection { wdCollapseEnd = 0, wdCollapseStart = 1 }
    public enum WdFindWrap { wdFindStop = 0, wdFindContinue = 1, wdFindAsk = 2 }
    public enum WdReplace { wdReplaceNone = 0, wdReplaceOne = 1, wdReplaceAll = 2 }

    // The text of a document (Doc set) or of a field code (Doc null), with the ranges open on it.
    internal class Story
    {
        internal readonly Document Doc;
        private readonly StringBuilder _text = new StringBuilder();
        private readonly List<WeakReference> _ranges = new List<WeakReference>();

        internal Story(Document doc) { Doc = doc; }

        internal int Length { get { return _text.Length; } }
        internal string Text(int start, int end) { return _text.ToString(start, end - start); }
        internal void Track(Range r) { _ranges.Add(new WeakReference(r)); }

        // Replaces [start, end) by text. Positions after the edit move by the change of length;
        // positions inside the replaced text go to its start (range starts) or its end (range
        // ends). A range that is not collapsed takes in an edit at either of its ends; a collapsed
        // range stays before an insertion at its position. A field whose result lies inside a
        // larger deleted stretch goes with it. The document keeps its last paragraph mark.
        internal void Replace(int start, int end, string text)
        {
            text = text.Replace("\r\n", "\r");
            if (Doc != null && end > start)
                Doc.FieldList.RemoveAll(f => start <= f.Result.Start && f.Result.End <= end && end - start > f.Result.End - f.Result.Start);
            _text.Remove(start, end - start).Insert(start, text);
            if (Doc != null && (_text.Length == 0 || _text[_text.Length - 1] != '\r')) _text.Append('\r');
            int delta = text.Length - (end - start);
            _ranges.RemoveAll(w => !w.IsAlive);
            foreach (WeakReference w in _ranges)
            {
                Range r = (Range)w.Target;
                if (r == null) continue;
                bool grow = end == start && r.E == start && r.S < r.E;
                r.S = Move(r.S, start, end, delta, start);
                r.E = grow ? r.E + delta : Move(r.E, start, end, delta, start + text.Length);
            }
        }

        private static int Move(int p, int start, int end, int delta, int inside)
        {
            if (end == start) return p > start ? p + delta : p;
            if (p >= end) return p + delta;
            return p > start ? inside : p;
        }
    }

    internal static class Clipboard
    {
        internal static string Text;
        internal static List<KeyValuePair<int, string>[]> Fields = new List<KeyValuePair<int, string>[]>();
    }

    public class Range
    {
        internal readonly Story Story;
        internal int S, E;
        private Find _find;

        internal Range(Story story, int start, int end)
        {
            Story = story;
            SetRange(start, end);
            story.Track(this);
        }

        public Document Document { get { return Story.Doc; } }

        public int Start
        {
            get { return S; }
            set { S = Clamp(value); if (E < S) E = S; }
        }

        public int End
        {
            get { return E; }
            set { E = Clamp(value); if (S > E) S = E; }
        }

        public void SetRange(int Start, int End)
        {
            S = Clamp(Start);
            E = Math.Max(S, Clamp(End));
        }

        private int Clamp(int p) { return Math.Max(0, Math.Min(p, Story.Length)); }

        // Setting the text replaces the range's text; the range then covers the new text.
        public string Text
        {
            get { return Story.Text(S, E); }
            set
            {
                int s = S;
                Story.Replace(S, E, value ?? "");
                SetRange(s, s + (value ?? "").Replace("\r\n", "\r").Length);
            }
        }

        public Find Find { get { return _find ?? (_find = new Find(this)); } }

        // Without a direction the range collapses to its start.
        public void Collapse(object Direction = null)
        {
            if (Direction != null && Convert.ToInt32(Direction) == (int)WdCollapseDirection.wdCollapseEnd) S = E;
            else E = S;
        }

        // The clipboard gets the text and the fields whose result lies inside the range.
        public void Copy()
        {
            Clipboard.Text = Text;
            Clipboard.Fields.Clear();
            if (Document == null) return;
            foreach (Field f in Document.FieldList)
                if (S <= f.Result.Start && f.Result.End <= E)
                    Clipboard.Fields.Add(new[] { new KeyValuePair<int, string>(f.Result.Start - S, f.CodeStory.Text(0, f.CodeStory.Length)),
                                                 new KeyValuePair<int, string>(f.Result.End - S, null) });
        }

        // Replaces the range by the clipboard's content: the range then covers it; a selection
        // collapses to its end.
        public void Paste()
        {
            if (Clipboard.Text == null) throw new COMException("This method or property is not available because the Clipboard is empty or not valid.");
            Text = Clipboard.Text;
            if (Document != null)
                foreach (KeyValuePair<int, string>[] f in Clipboard.Fields)
                    Document.FieldList.Add(new Field(Story, S + f[0].Key, S + f[1].Key, f[0].Value));
            if (this is Selection) Collapse(WdCollapseDirection.wdCollapseEnd);
        }
    }

    public class Selection : Range
    {
        internal Selection(Story story) : base(story, 0, 0) { }
    }

    public class Replacement
    {
        public string Text { get; set; } = "";
        public void ClearFormatting() { }
    }

    public class Find
    {
        private readonly Range _target;

        internal Find(Range target) { _target = target; }

        public string Text { get; set; } = "";
        public Replacement Replacement { get; } = new Replacement();
        public bool Forward { get; set; } = true;
        public WdFindWrap Wrap { get; set; } = WdFindWrap.wdFindStop;
        public bool Format { get; set; }
        public bool MatchCase { get; set; }
        public bool MatchWholeWord { get; set; }
        public bool MatchWildcards { get; set; }
        public bool MatchSoundsLike { get; set; }
        public bool MatchAllWordForms { get; set; }

        // Formatting is not kept by this stand-in: there is none to clear.
        public void ClearFormatting() { }

        // Looks for the text inside the range (from a collapsed range: up to the end of the
        // document; with wdFindContinue: then in the whole document). On a match the range moves
        // onto it. ReplaceWith without Replace replaces that one match (the range then covers the
        // new text); wdReplaceAll replaces every match of the range (collapsed, or with
        // wdFindContinue: of the whole document). Returns whether something was found.
        public bool Execute(object FindText = null, object ReplaceWith = null, object Replace = null)
        {
            if (FindText != null) Text = FindText.ToString();
            if (MatchWildcards || MatchSoundsLike || MatchAllWordForms)
                throw new NotSupportedException("Word stand-in: wildcards, sounds-like and word forms are not supported.");
            if (string.IsNullOrEmpty(Text)) return false;
            string with = (ReplaceWith != null ? ReplaceWith.ToString() : Replacement.Text).Replace("\r\n", "\r");
            WdReplace mode = Replace != null ? (WdReplace)Convert.ToInt32(Replace)
                           : ReplaceWith != null ? WdReplace.wdReplaceOne : WdReplace.wdReplaceNone;
            Story story = _target.Story;
            bool collapsed = _target.Start == _target.End;
            bool wrap = Wrap == WdFindWrap.wdFindContinue;

            if (mode == WdReplace.wdReplaceAll)
            {
                int lo = wrap ? 0 : _target.Start;
                int hi = wrap || collapsed ? story.Length : _target.End;
                int count = 0, at;
                while ((at = Match(story, lo, hi, true)) >= 0)
                {
                    story.Replace(at, at + Text.Length, with);
                    hi += with.Length - Text.Length;
                    lo = at + with.Length;
                    count++;
                }
                return count > 0;
            }

            int found = Forward ? Match(story, _target.Start, collapsed ? story.Length : _target.End, true)
                                : Match(story, collapsed ? 0 : _target.Start, _target.End, false);
            if (found < 0 && wrap) found = Match(story, 0, story.Length, Forward);
            if (found < 0) return false;
            _target.SetRange(found, found + Text.Length);
            if (mode != WdReplace.wdReplaceNone) _target.Text = with;
            return true;
        }

        private int Match(Story story, int lo, int hi, bool forward)
        {
            string area = story.Text(lo, hi);
            StringComparison cmp = MatchCase ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
            int at = forward ? area.IndexOf(Text, cmp) : area.LastIndexOf(Text, cmp);
            while (at >= 0 && MatchWholeWord && !(Edge(area, at - 1) && Edge(area, at + Text.Length)))
                at = forward ? area.IndexOf(Text, at + 1, cmp) : (at == 0 ? -1 : area.LastIndexOf(Text, at - 1, cmp));
            return at < 0 ? -1 : lo + at;
        }

        private static bool Edge(string s, int i) { return i < 0 || i >= s.Length || !char.IsLetterOrDigit(s[i]); }
    }

    public class Characters
    {
        private readonly Story _story;
        internal Characters(Story story) { _story = story; }

        public Range Last { get { return new Range(_story, _story.Length - 1, _story.Length); } }
    }

    public class Fields
    {
        private readonly Document _doc;
        internal Fields(Document doc)
        {
            _doc = doc;
            doc.FieldList.Sort((a, b) => a.Result.Start.CompareTo(b.Result.Start));
        }

        public int Count { get { return _doc.FieldList.Count; } }

        // 1-based, in the order of the document.
        [System.Runtime.CompilerServices.IndexerName("Item")]
        public Field this[int Index] { get { return _doc.FieldList[Index - 1]; } }
    }

    // A field: its code (a text of its own) and its result (a range of the document's text).
    public class Field
    {
        internal readonly Story CodeStory;
        private readonly Range _result;

        internal Field(Story main, int start, int end, string code)
        {
            _result = new Range(main, start, end);
            CodeStory = new Story(null);
            CodeStory.Replace(0, 0, code);
        }

        public Range Code { get { return new Range(CodeStory, 0, CodeStory.Length); } }
        public Range Result { get { return _result; } }
    }
}
