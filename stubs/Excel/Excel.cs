// Replacement for Microsoft Excel's interop types (Application, ApplicationClass, Workbooks, Workbook, Sheets,
// Worksheet, Range) with the members the parts call. A workbook file here is plain text: a line "[name]" starts a
// sheet, each following line "row<TAB>column<TAB>value" is a cell. Open reads such a file, SaveAs writes one.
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
        Workbooks Workbooks { get; }
        void Quit();
    }

    [ComVisible(true), ProgId("Excel.Application")]
    public class ApplicationClass : Application
    {
        public bool Visible { get; set; }
        public Workbooks Workbooks { get; } = new Workbooks();
        public void Quit() { }
    }

    public class Workbooks
    {
        /// <summary>Reads a workbook file; a file that is not in the text form above is refused.</summary>
        public Workbook Open(string Filename)
        {
            if (!File.Exists(Filename)) throw new FileNotFoundException("Workbook not found: " + Filename, Filename);
            var wb = new Workbook();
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
        public Sheets Sheets { get; } = new Sheets();

        public void SaveAs(string Filename)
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
        public int Count => All.Count;

        internal Worksheet Add(string name) { var s = new Worksheet { Name = name }; All.Add(s); return s; }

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
    }

    public class Range
    {
        internal readonly SortedDictionary<Tuple<int, int>, object> Values = new SortedDictionary<Tuple<int, int>, object>();

        public object this[object RowIndex, object ColumnIndex]
        {
            get { Values.TryGetValue(Key(RowIndex, ColumnIndex), out object v); return v; }
            set { Values[Key(RowIndex, ColumnIndex)] = value; }
        }

        private static Tuple<int, int> Key(object r, object c) => Tuple.Create(Convert.ToInt32(r), Convert.ToInt32(c));
    }
}
