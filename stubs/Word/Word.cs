// Replacement for Microsoft Word's interop types (Application, ApplicationClass, Documents, Document, Bookmarks,
// Bookmark, Range, InlineShapes) with the members part 010's report code calls. A document here is plain text:
// Documents.Add(template) reads a text file in which "[[NAME]]" marks the bookmark NAME (the marker itself is not
// part of the text), Documents.Add() starts an empty document, SaveAs writes the text to the file named. A picture
// added to a range is written as the line "[picture: path]".
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;

namespace Microsoft.Office.Interop.Word
{
    public interface Application
    {
        bool Visible { get; set; }
        Documents Documents { get; }
        void Quit(object SaveChanges = null);
    }

    [ComVisible(true), ProgId("Word.Application")]
    public class ApplicationClass : Application
    {
        public bool Visible { get; set; }
        public Documents Documents { get; } = new Documents();
        public void Quit(object SaveChanges = null) { }
    }

    public class Documents
    {
        /// <summary>A new document: empty, or the text and bookmarks of the template file.</summary>
        public Document Add(object Template = null)
        {
            var doc = new Document();
            string path = Template as string;
            if (!string.IsNullOrEmpty(path))
            {
                if (!File.Exists(path)) throw new COMException("The template " + path + " was not found.");
                doc.Load(File.ReadAllText(path));
            }
            return doc;
        }
    }

    public class Document
    {
        internal readonly StringBuilder Body = new StringBuilder();
        internal readonly Dictionary<string, int[]> Marks = new Dictionary<string, int[]>(StringComparer.OrdinalIgnoreCase);

        public Document() { Bookmarks = new Bookmarks(this); }

        public Bookmarks Bookmarks { get; private set; }

        /// <summary>The whole text of the document.</summary>
        public Range Content { get { return new Range(this, 0, Body.Length); } }

        /// <summary>The text from Start to End (to the end of the document by default).</summary>
        public Range Range(object Start = null, object End = null)
        {
            int s = Start == null ? 0 : Convert.ToInt32(Start);
            return new Range(this, s, End == null ? Body.Length : Convert.ToInt32(End));
        }

        public void SaveAs(object FileName) { File.WriteAllText(Convert.ToString(FileName), Body.ToString()); }

        public void Close(object SaveChanges = null) { }

        internal void Load(string text)
        {
            int last = 0;
            foreach (Match m in Regex.Matches(text, @"\[\[([^\]]+)\]\]"))
            {
                Body.Append(text, last, m.Index - last);
                Marks[m.Groups[1].Value] = new[] { Body.Length, Body.Length };
                last = m.Index + m.Length;
            }
            Body.Append(text, last, text.Length - last);
        }

        /// <summary>Replaces the text from start to end; bookmarks after it move with the text.</summary>
        internal void Replace(int start, int end, string text)
        {
            Body.Remove(start, end - start).Insert(start, text);
            int shift = text.Length - (end - start);
            foreach (var r in Marks.Values)
            {
                if (r[0] >= end && !(r[0] == start && r[1] == end)) r[0] += shift;
                if (r[1] >= end) r[1] += shift;
            }
        }
    }

    public class Bookmarks
    {
        private readonly Document doc;
        internal Bookmarks(Document doc) { this.doc = doc; }
        public bool Exists(string Name) { return doc.Marks.ContainsKey(Name); }
        public Bookmark Item(object Index)
        {
            string name = Convert.ToString(Index);
            if (!doc.Marks.ContainsKey(name)) throw new COMException("The requested member of the collection does not exist.");
            return new Bookmark(doc, name);
        }
    }

    public class Bookmark
    {
        private readonly Document doc;
        internal Bookmark(Document doc, string name) { this.doc = doc; Name = name; }
        public string Name { get; private set; }
        public Range Range { get { return new Range(doc, doc.Marks[Name][0], doc.Marks[Name][1], Name); } }
    }

    public class Range
    {
        private readonly Document doc;
        private readonly string mark;
        internal Range(Document doc, int start, int end, string mark = null) { this.doc = doc; Start = start; End = end; this.mark = mark; }
        public int Start { get; private set; }
        public int End { get; private set; }

        /// <summary>The text of the range; setting it replaces the text (a bookmark's range then holds the new text).</summary>
        public string Text
        {
            get { return doc.Body.ToString(Start, End - Start); }
            set
            {
                string t = value ?? "";
                doc.Replace(Start, End, t);
                End = Start + t.Length;
                if (mark != null) doc.Marks[mark] = new[] { Start, End };
            }
        }

        public void InsertAfter(string Text) { doc.Replace(End, End, Text ?? ""); End += (Text ?? "").Length; }

        public InlineShapes InlineShapes { get { return new InlineShapes(this); } }
    }

    public class InlineShapes
    {
        private readonly Range range;
        internal InlineShapes(Range range) { this.range = range; }
        public object AddPicture(string FileName, object LinkToFile = null, object SaveWithDocument = null, object Range = null)
        {
            if (!File.Exists(FileName)) throw new COMException("The picture " + FileName + " was not found.");
            range.InsertAfter("[picture: " + FileName + "]");
            return null;
        }
    }
}
