// Stand-in for the host's geoprocessing tool Statistics (analysis) of ESRI.ArcGIS.Geoprocessing.GeoProcessor.
using System;
using System.Collections.Generic;
using System.Linq;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>Statistics (in_table, out_table, "field STAT" ";"-separated with STAT one of SUM MEAN MIN MAX RANGE
        /// STD COUNT FIRST LAST, case fields ";"-separated): a new table with a row for each set of case values (one row
        /// without case fields): the case fields, FREQUENCY and a field STAT_field for each statistic. On a layer or view
        /// with joins the fields are "table.field" of its own and the joined tables, named table_field in the output.</summary>
        private IGeoProcessorResult ToolStatistics(string name, IVariantArray values)
        {
            return Summarize(name, values, Text(values, 2), Text(values, 3), false);
        }

        /// <summary>The table of Statistics and Frequency (in_table at 0, out_table at 1): a row for each set of values
        /// of the case fields ("field STAT" items and case fields ";"-separated). Statistics puts the case fields before
        /// FREQUENCY and names a statistic STAT_field; Frequency (frequency) puts FREQUENCY first and gives a statistic
        /// the name and type of its field.</summary>
        private IGeoProcessorResult Summarize(string name, IVariantArray values, string statistics, string caseFields, bool frequency)
        {
            var input = InputTable(name, values, 0);
            // A layer or view with joins: its fields and the joined ones by "table.field"; the output names them
            // "table_field", as the host does.
            object view = Named(values.Element(0));
            var joins = JoinsOf(view);
            Func<string, Column> column = f =>
            {
                if (joins.Count == 0)
                {
                    int i = input.FindField(f);
                    return i < 0 ? null : new Column { Field = input.Fields.Field(i), Name = input.Fields.Field(i).Name.Replace('.', '_'), Get = r => ((IRowBuffer)r.Key)[i] };
                }
                int dot = f.LastIndexOf('.');
                string table = dot > 0 ? f.Substring(0, dot) : null, field = f.Substring(dot + 1);
                var owners = new List<KeyValuePair<string, IFields>> { new KeyValuePair<string, IFields>(NameOf(view), input.Fields) };
                owners.AddRange(joins.Select(j => new KeyValuePair<string, IFields>(j.Name, j.Table.Fields)));
                foreach (var o in owners)
                {
                    int i = o.Value.FindField(field);
                    if (i < 0 || (table != null && !string.Equals(table, o.Key, StringComparison.OrdinalIgnoreCase))) continue;
                    string key = o.Key + "." + o.Value.Field(i).Name;
                    return new Column { Field = o.Value.Field(i), Name = key.Replace('.', '_'), Get = r => r.Value.TryGetValue(key, out var x) ? x : DBNull.Value };
                }
                return null;
            };
            var stats = new List<KeyValuePair<Column, string>>();
            foreach (var item in statistics.Split(';'))
            {
                var p = item.Trim().Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                if (p.Length == 0) continue;
                var col = column(p[0]);
                string stat = p.Length > 1 ? p[1].ToUpperInvariant() : "";
                if (col == null) throw Failure(name, "The field " + p[0] + " does not exist.");
                if (!new[] { "SUM", "MEAN", "MIN", "MAX", "RANGE", "STD", "COUNT", "FIRST", "LAST" }.Contains(stat)) throw Failure(name, "The statistic " + stat + " is not valid.");
                stats.Add(new KeyValuePair<Column, string>(col, stat));
            }
            var cases = new List<Column>();
            foreach (var c in caseFields.Split(';'))
            {
                if (c.Trim().Length == 0) continue;
                var col = column(c.Trim());
                if (col == null) throw Failure(name, "The case field " + c.Trim() + " does not exist.");
                cases.Add(col);
            }
            // The rows by their case values, in the order of the values.
            var groups = new SortedDictionary<string, List<object[]>>(StringComparer.Ordinal);
            var rows = SourceRows(input, joins.Count > 0);
            foreach (var r in rows)
            {
                // The case values, then the statistics' values.
                var v = cases.Concat(stats.Select(x => x.Key)).Select(col => col.Get(r)).ToArray();
                string key = string.Join("\u0001", v.Take(cases.Count).Select(x => x is IComparable && !(x is string) ? Convert.ToDouble(x).ToString("000000000000000.000000000", System.Globalization.CultureInfo.InvariantCulture) : Convert.ToString(x)));
                if (!groups.TryGetValue(key, out var list)) groups[key] = list = new List<object[]>();
                list.Add(v);
            }
            if (groups.Count == 0 && cases.Count == 0) groups[""] = new List<object[]>();
            var fields = new Fields();
            if (frequency) fields.AddField(new Field { Name = "FREQUENCY", Type = esriFieldType.esriFieldTypeInteger, Length = 9 });
            foreach (var c in cases) { var f = (Field)((IClone)c.Field).Clone(); f.Name = c.Name; fields.AddField(f); }
            if (!frequency) fields.AddField(new Field { Name = "FREQUENCY", Type = esriFieldType.esriFieldTypeInteger, Length = 9 });
            foreach (var st in stats)
            {
                var src = st.Key.Field;
                var f = frequency || st.Value == "FIRST" || st.Value == "LAST" ? (Field)((IClone)src).Clone()
                    : new Field { Type = st.Value == "COUNT" ? esriFieldType.esriFieldTypeInteger : esriFieldType.esriFieldTypeDouble, Length = st.Value == "COUNT" ? 9 : 19, Scale = st.Value == "COUNT" ? 0 : 11 };
                f.Name = frequency ? st.Key.Name : st.Value + "_" + st.Key.Name;
                fields.AddField(f);
            }
            string outName;
            var ws = OutputWorkspace(name, values, 1, out outName);
            var output = (Table)ws.CreateTable(outName, fields, null, null, "");
            foreach (var g in groups.Values)
            {
                var v = output.NewValues();
                v[output.OidIndex] = output.NewOid();
                // The case fields from k, FREQUENCY at n, the statistics after both.
                int n = output.FieldList.FindField("FREQUENCY"), k = frequency ? n + 1 : n - cases.Count;
                for (int c = 0; c < cases.Count; c++) v[k + c] = g.Count > 0 ? g[0][c] : DBNull.Value;
                v[n] = g.Count;
                for (int s = 0; s < stats.Count; s++)
                {
                    var all = g.Select(r => r[cases.Count + s]).ToList();
                    var nums = all.Where(x => x != null && !(x is DBNull)).Select(x => { double d; return double.TryParse(Convert.ToString(x, System.Globalization.CultureInfo.InvariantCulture), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out d) ? (double?)d : null; }).Where(d => d.HasValue).Select(d => d.Value).ToList();
                    object value;
                    switch (stats[s].Value)
                    {
                        case "COUNT": value = all.Count(x => x != null && !(x is DBNull)); break;
                        case "FIRST": value = all.Count > 0 ? all[0] : DBNull.Value; break;
                        case "LAST": value = all.Count > 0 ? all[all.Count - 1] : DBNull.Value; break;
                        default:
                            if (nums.Count == 0) { value = DBNull.Value; break; }
                            double mean = nums.Average();
                            switch (stats[s].Value)
                            {
                                case "SUM": value = nums.Sum(); break;
                                case "MEAN": value = mean; break;
                                case "MIN": value = nums.Min(); break;
                                case "MAX": value = nums.Max(); break;
                                case "RANGE": value = nums.Max() - nums.Min(); break;
                                default: value = Math.Sqrt(nums.Sum(d => (d - mean) * (d - mean)) / nums.Count); break;
                            }
                            break;
                    }
                    int j = n + (frequency ? cases.Count : 0) + 1 + s;
                    try { v[j] = RowValues.ToFieldType(output.FieldList.Field(j), value); } catch (System.Runtime.InteropServices.COMException) { v[j] = DBNull.Value; }
                }
                output.Records.Add(v);
            }
            output.Save();
            return Done(name);
        }

        /// <summary>A field Statistics reads: its definition, its name in the output and its value in a row.</summary>
        private sealed class Column
        {
            internal IField Field;
            internal string Name;
            internal Func<KeyValuePair<IRow, Dictionary<string, object>>, object> Get;
        }
    }
}
