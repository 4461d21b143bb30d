// Stand-in for the word processor the document merge drives (a host program, not rebuilt): a
// document is a text file, opened, searched, changed through ranges, saved and closed. Only the
// members the add-on and its merge library call.
using System;
using System.IO;
using System.Text;

namespace Microsoft.Office.Interop.Word
{
    public class Application
    {
        public bool Visible { get; set; }
        public Documents Documents { get; } = new Documents();
        public void Quit() { }
    }

    public class Documents
    {
        /// <summary>The documents open on the screen, until they are closed (the client's console
        /// shows them).</summary>
        public static readonly System.Collections.Generic.List<Document> Shown = new System.Collections.Generic.List<Document>();

        /// <summary>Opens a document file; a read-only document refuses Save.</summary>
        public Document Open(object FileName, object ConfirmConversions = null, object ReadOnly = null)
        {
            string path = Convert.ToString(FileName).Replace('\\', Path.DirectorySeparatorChar);
            if (!File.Exists(path)) throw new FileNotFoundException("Document introuvable : " + FileName, path);
            var doc = new Document(path, ReadOnly is bool b && b);
            lock (Shown) Shown.Add(doc);
            return doc;
        }
    }

    public class Document
    {
        internal readonly StringBuilder text;
        readonly bool readOnly;
        public string FullName { get; }
        public bool Saved { get; private set; } = true;

        internal Document(string path, bool readOnly)
        {
            FullName = path; this.readOnly = readOnly;
            text = new StringBuilder(File.ReadAllText(path, Encoding.UTF8));
        }

        /// <summary>The whole text, or the part between two character positions.</summary>
        public Range Range(object Start = null, object End = null)
            => new Range(this, Start == null ? 0 : Convert.ToInt32(Start), End == null ? text.Length : Convert.ToInt32(End));

        public Range Content => Range();
        public Characters Characters => new Characters(this);

        internal void Changed() => Saved = false;

        public void Save()
        {
            if (readOnly) throw new IOException("Document en lecture seule : " + FullName);
            File.WriteAllText(FullName, text.ToString(), new UTF8Encoding(false));
            Saved = true;
        }

        /// <summary>
        /// The file is written, but FullName keeps the old path in this stub. Word makes the
        /// document refer to the new file after SaveAs.
        /// </summary>
        public void SaveAs(object FileName)
        {
            File.WriteAllText(Convert.ToString(FileName).Replace('\\', Path.DirectorySeparatorChar), text.ToString(), new UTF8Encoding(false));
            Saved = true;
        }

        /// <summary>
        /// SaveChanges is ignored here: closing never saves. Word saves or prompts as that argument
        /// says.
        /// </summary>
        public void Close(object SaveChanges = null) { lock (Documents.Shown) Documents.Shown.Remove(this); }

        public bool ReadOnly => readOnly;
    }

    public class Characters
    {
        readonly Document doc;
        internal Characters(Document doc) { this.doc = doc; }
        public int Count => doc.text.Length;
        public Range First => new Range(doc, 0, Math.Min(1, doc.text.Length));
        public Range Last => new Range(doc, Math.Max(0, doc.text.Length - 1), doc.text.Length);
    }

    /// <summary>A stretch of the document's text between Start and End.</summary>
    public class Range
    {
        internal readonly Document doc;
        public int Start { get; set; }
        public int End { get; set; }

        internal Range(Document doc, int start, int end) { this.doc = doc; Start = Clamp(start); End = Clamp(end); }
        int Clamp(int p) => Math.Max(0, Math.Min(p, doc.text.Length));

        public void SetRange(int Start, int End) { this.Start = Clamp(Start); this.End = Clamp(End); }

        public string Text
        {
            get => doc.text.ToString(Start, End - Start);
            set
            {
                doc.text.Remove(Start, End - Start).Insert(Start, value ?? "");
                End = Start + (value ?? "").Length;
                doc.Changed();
            }
        }

        public void InsertAfter(string Text) { doc.text.Insert(End, Text); End += Text.Length; doc.Changed(); }
        public void InsertBefore(string Text) { doc.text.Insert(Start, Text); End += Text.Length; doc.Changed(); }

        public Find Find => new Find(this);
    }

    public enum WdReplace { wdReplaceNone = 0, wdReplaceOne = 1, wdReplaceAll = 2 }

    /// <summary>Searches the range's text; a hit narrows the range to it, and with a replacement
    /// the text found is replaced (once or everywhere).</summary>
    public class Find
    {
        readonly Range range;
        internal Find(Range range) { this.range = range; }
        public string Text { get; set; } = "";
        public Replacement Replacement { get; } = new Replacement();
        public bool MatchCase { get; set; }
        public bool Found { get; private set; }

        /// <summary>
        /// MatchWholeWord, MatchWildcards, MatchSoundsLike, MatchAllWordForms, Forward, Wrap and
        /// Format are ignored in this stub, while Word applies each of them to the search.
        /// </summary>
        public bool Execute(object FindText = null, object MatchCase = null, object MatchWholeWord = null, object MatchWildcards = null,
            object MatchSoundsLike = null, object MatchAllWordForms = null, object Forward = null, object Wrap = null, object Format = null,
            object ReplaceWith = null, object Replace = null)
        {
            string what = FindText == null ? Text : Convert.ToString(FindText);
            string with = ReplaceWith == null ? Replacement.Text : Convert.ToString(ReplaceWith);
            var mode = Replace == null ? (ReplaceWith == null ? WdReplace.wdReplaceNone : WdReplace.wdReplaceOne) : (WdReplace)Convert.ToInt32(Replace);
            var cmp = MatchCase is bool mc && mc || this.MatchCase ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
            if (string.IsNullOrEmpty(what)) return Found = false;
            int from = range.Start;
            int at = range.doc.text.ToString(from, range.End - from).IndexOf(what, cmp);
            if (at < 0) return Found = false;
            at += from;
            if (mode == WdReplace.wdReplaceNone) { range.SetRange(at, at + what.Length); return Found = true; }
            int end = range.End;
            do
            {
                range.doc.text.Remove(at, what.Length).Insert(at, with ?? "");
                end += (with ?? "").Length - what.Length;
                range.doc.Changed();
                if (mode == WdReplace.wdReplaceOne) break;
                int next = at + (with ?? "").Length;
                int found = next <= end ? range.doc.text.ToString(next, end - next).IndexOf(what, cmp) : -1;
                at = found < 0 ? -1 : next + found;
            } while (at >= 0);
            return Found = true;
        }
    }

    public class Replacement
    {
        public string Text { get; set; } = "";
    }
}
