// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPValueTable: keeps its column types and rows; its text is the rows
// joined by ";" with the columns joined by " " (a value with spaces in quotes).
using System.Collections.Generic;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    /// <summary>
    /// Rows are arrays padded to at least the number of column types, and GetAsText writes a null
    /// cell as "#". SetAsText first clears every row. It then builds each cell through its column's
    /// data type, or as a GPString where that column has no type.
    /// </summary>
    public class GPValueTable : IGPValueTable
    {
        private readonly List<IGPDataType> _types = new List<IGPDataType>();
        private readonly List<IGPValue[]> _rows = new List<IGPValue[]>();

        public void AddDataType(IGPDataType dataType) { _types.Add(dataType); }
        public int RecordCount { get { return _rows.Count; } }
        public IGPValue GetValue(int record, int column) { return _rows[record][column]; }
        public void SetValue(int record, int column, IGPValue value) { _rows[record][column] = value; }
        public ESRI.ArcGIS.esriSystem.IArray GetRecord(int record)
        {
            var a = new ESRI.ArcGIS.esriSystem.Array();
            foreach (var v in _rows[record]) a.Add(v);
            return a;
        }
        public void AddRecord(ESRI.ArcGIS.esriSystem.IArray record)
        {
            var row = new IGPValue[System.Math.Max(_types.Count, record.Count)];
            for (int i = 0; i < record.Count; i++) row[i] = record.get_Element(i) as IGPValue;
            _rows.Add(row);
        }
        public IGPDataType DataType { get { var t = new GPValueTableType(); foreach (var d in _types) t.AddDataType(d, d == null ? "" : d.Name, 50); return t; } }
        public bool IsEmpty() { return _rows.Count == 0; }
        public void Empty() { _rows.Clear(); }
        public string GetAsText()
        {
            var rows = new List<string>();
            foreach (var r in _rows)
                rows.Add(string.Join(" ", System.Array.ConvertAll(r, v => { string s = v == null ? "#" : v.GetAsText(); return s.Contains(" ") ? "'" + s + "'" : s; })));
            return string.Join(";", rows);
        }
        public IGPMessage SetAsText(string text)
        {
            _rows.Clear();
            if (string.IsNullOrEmpty(text)) return new GPMessage();
            foreach (var line in text.Split(';'))
            {
                var cells = System.Text.RegularExpressions.Regex.Matches(line, "'[^']*'|\\S+");
                var row = new IGPValue[System.Math.Max(_types.Count, cells.Count)];
                for (int i = 0; i < cells.Count; i++)
                {
                    string s = cells[i].Value.Trim('\'');
                    var t = i < _types.Count ? _types[i] : null;
                    row[i] = t != null ? t.CreateValue(s) : new GPString { Value = s };
                }
                _rows.Add(row);
            }
            return new GPMessage();
        }
    }
}
