// Replacement for Microsoft Excel's interop types (Application, ApplicationClass, Workbooks, Workbook, Sheets,
// Worksheet, Range, Cell) with the members the parts call. A workbook file here is plain text: a line "[name]" starts a
// sheet, each following line "row<TAB>column<TAB>value" is a cell. Open reads such a file, SaveAs writes one, Save writes it back; after
// a SaveAs each cell the caller sets is written through to that file, as the visible workbook would show it.
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace Microsoft.Office.Interop.Excel
{
    public interface Application
    {
        bool Visible { get; set; }
        bool DisplayAlerts { get; set; }
        Workbooks Workbooks { get; }
        void Quit();
    }

    [ComVisible(true), ProgId("Excel.Application")]
    public class ApplicationClass : Application
    {
        public bool Visible { get; set; }
        /// <summary>Off: closing or quitting asks nothing (part 018 quits a hidden Excel).</summary>
        public bool DisplayAlerts { get; set; } = true;
        public Workbooks Workbooks { get; } = new Workbooks();
        public void Quit() { }
    }

    public class Workbooks
    {
        /// <summary>A new workbook with one empty sheet, "Sheet1" (part 018).</summary>
        public Workbook Add() { var wb = new Workbook(); wb.Sheets.Book = wb; wb.Sheets.Add("Sheet1"); return wb; }

        /// <summary>Reads a workbook file; a file that is not in the text form above is refused.</summary>
        public Workbook Open(string Filename)
        {
            if (!File.Exists(Filename)) throw new FileNotFoundException("Workbook not found: " + Filename, Filename);
            var wb = new Workbook { _file = Filename };
            wb.Sheets.Book = wb;
            Worksheet cur = null;
            foreach (string line in File.ReadAllLines(Filename))
            {
                if (line.Length == 0) continue;
                if (line.StartsWith("[") && line.EndsWith("]")) { cur = wb.Sheets.Add(line.Substring(1, line.Length - 2)); continue; }
                string[] p = line.Split('\t');
                if (cur == null || p.Length != 3 || !int.TryParse(p[0], out int r) || !int.TryParse(p[1], out int c))
                    throw new COMException("'" + Filename + "' is not a workbook this replacement reads (text sheets of row, column, value).");
                cur.Cells[r, c] = p[2];
            }
            return wb;
        }
    }

    public class Workbook
    {
        private string _savedAs;
        internal string _file;
        public Sheets Sheets { get; } = new Sheets();

        /// <summary>Closes the workbook (part 005); what SaveAs wrote stays written.</summary>
        public void Close(object SaveChanges = null) { }

        public void SaveAs(string Filename)
        {
            _savedAs = _file = Filename;
            Write(Filename);
        }

        /// <summary>Writes the workbook to the file it was opened from or saved as (part 004).</summary>
        public void Save()
        {
            if (_file == null) throw new COMException("The workbook has no file yet: save it with SaveAs.");
            Write(_file);
        }

        internal void CellChanged() { if (_savedAs != null) Write(_savedAs); }

        private void Write(string Filename)
        {
            var sb = new StringBuilder();
            foreach (Worksheet s in Sheets.All)
            {
                sb.Append('[').Append(s.Name).Append("]\n");
                foreach (var kv in s.Cells.Values)
                    sb.Append(kv.Key.Item1).Append('\t').Append(kv.Key.Item2).Append('\t')
                      .Append(Convert.ToString(kv.Value, System.Globalization.CultureInfo.InvariantCulture)).Append('\n');
            }
            File.WriteAllText(Filename, sb.ToString());
        }
    }

    public class Sheets
    {
        internal readonly List<Worksheet> All = new List<Worksheet>();
        internal Workbook Book;
        public int Count => All.Count;

        internal Worksheet Add(string name) { var s = new Worksheet { Name = name }; s.Cells.Book = Book; All.Add(s); return s; }

        /// <summary>Sheets(i) / Sheets("name") as callers write it (part 005).</summary>
        [System.Runtime.CompilerServices.IndexerName("Default")]
        public Worksheet this[object Index] => Item(Index);

        /// <summary>The sheet at a 1-based position, or by name (without case).</summary>
        public Worksheet Item(object Index)
        {
            if (Index is string n)
                return All.Find(s => string.Equals(s.Name, n, StringComparison.OrdinalIgnoreCase))
                       ?? throw new COMException("Invalid index: " + n);
            int i = Convert.ToInt32(Index);
            if (i < 1 || i > All.Count) throw new COMException("Invalid index: " + i);
            return All[i - 1];
        }
    }

    public class Worksheet
    {
        public string Name { get; set; }
        public Range Cells { get; } = new Range();
        public void Activate() { }

        /// <summary>The cell at an A1-style address ("B3") (part 005 reads .Value).</summary>
        public Cell Range(string Cell1)
        {
            var m = System.Text.RegularExpressions.Regex.Match(Cell1.Replace("$", "").Trim().ToUpperInvariant(), "^([A-Z]+)([0-9]+)$");
            if (!m.Success) throw new COMException("Invalid range: " + Cell1);
            int col = 0;
            foreach (char ch in m.Groups[1].Value) col = col * 26 + (ch - 'A' + 1);
            return new Cell(Cells, int.Parse(m.Groups[2].Value), col);
        }
    }

    /// <summary>One cell of a sheet, whose Value reads and writes the sheet's cell (part 005 reads Cells(r, c).Value).</summary>
    public class Cell
    {
        private readonly Range cells; private readonly int row, col;
        internal Cell(Range cells, int row, int col) { this.cells = cells; this.row = row; this.col = col; }
        public object Value { get { return cells.Get(row, col); } set { cells[row, col] = value; } }
        public override string ToString() { return Convert.ToString(Value); }
    }

    public class Range
    {
        internal readonly SortedDictionary<Tuple<int, int>, object> Values = new SortedDictionary<Tuple<int, int>, object>();
        internal Workbook Book;

        public object this[object RowIndex, object ColumnIndex]
        {
            get { return new Cell(this, Convert.ToInt32(RowIndex), Convert.ToInt32(ColumnIndex)); }
            set { Values[Key(RowIndex, ColumnIndex)] = value; Book?.CellChanged(); }
        }

        internal object Get(int r, int c) { Values.TryGetValue(Key(r, c), out object v); return v; }

        private static Tuple<int, int> Key(object r, object c) => Tuple.Create(Convert.ToInt32(r), Convert.ToInt32(c));
    }
}
