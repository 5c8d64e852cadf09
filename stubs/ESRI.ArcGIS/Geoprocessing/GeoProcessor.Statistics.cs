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
        /// without case fields): the case fields, FREQUENCY and a field STAT_field for each statistic.</summary>
        private IGeoProcessorResult ToolStatistics(string name, IVariantArray values)
        {
            var input = InputTable(name, values, 0);
            var stats = new List<KeyValuePair<int, string>>();
            foreach (var item in Text(values, 2).Split(';'))
            {
                var p = item.Trim().Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                if (p.Length == 0) continue;
                int i = input.FindField(p[0]);
                string stat = p.Length > 1 ? p[1].ToUpperInvariant() : "";
                if (i < 0) throw Failure(name, "The field " + p[0] + " does not exist.");
                if (!new[] { "SUM", "MEAN", "MIN", "MAX", "RANGE", "STD", "COUNT", "FIRST", "LAST" }.Contains(stat)) throw Failure(name, "The statistic " + stat + " is not valid.");
                stats.Add(new KeyValuePair<int, string>(i, stat));
            }
            var cases = new List<int>();
            foreach (var c in Text(values, 3).Split(';'))
            {
                if (c.Trim().Length == 0) continue;
                int i = input.FindField(c.Trim());
                if (i < 0) throw Failure(name, "The case field " + c.Trim() + " does not exist.");
                cases.Add(i);
            }
            // The rows by their case values, in the order of the values.
            var groups = new SortedDictionary<string, List<object[]>>(StringComparer.Ordinal);
            var cursor = input is ESRI.ArcGIS.Carto.IFeatureLayer layer ? (ICursor)layer.Search(null, false) : input.Search(null, false);
            for (var r = cursor.NextRow(); r != null; r = cursor.NextRow())
            {
                var v = Enumerable.Range(0, input.Fields.FieldCount).Select(i => ((IRowBuffer)r)[i]).ToArray();
                string key = string.Join("\u0001", cases.Select(i => v[i] is IComparable && !(v[i] is string) ? Convert.ToDouble(v[i]).ToString("000000000000000.000000000", System.Globalization.CultureInfo.InvariantCulture) : Convert.ToString(v[i])));
                if (!groups.TryGetValue(key, out var list)) groups[key] = list = new List<object[]>();
                list.Add(v);
            }
            if (groups.Count == 0 && cases.Count == 0) groups[""] = new List<object[]>();
            var fields = new Fields();
            foreach (var i in cases) { var f = (Field)((IClone)input.Fields.Field(i)).Clone(); f.Name = f.Name.Replace('.', '_'); fields.AddField(f); }
            fields.AddField(new Field { Name = "FREQUENCY", Type = esriFieldType.esriFieldTypeInteger, Length = 9 });
            foreach (var s in stats)
            {
                var src = input.Fields.Field(s.Key);
                var f = s.Value == "FIRST" || s.Value == "LAST" ? (Field)((IClone)src).Clone()
                    : new Field { Type = s.Value == "COUNT" ? esriFieldType.esriFieldTypeInteger : esriFieldType.esriFieldTypeDouble, Length = s.Value == "COUNT" ? 9 : 19, Scale = s.Value == "COUNT" ? 0 : 11 };
                f.Name = s.Value + "_" + src.Name.Replace('.', '_');
                fields.AddField(f);
            }
            string outName;
            var ws = OutputWorkspace(name, values, 1, out outName);
            var output = (Table)ws.CreateTable(outName, fields, null, null, "");
            foreach (var g in groups.Values)
            {
                var v = output.NewValues();
                v[output.OidIndex] = output.NewOid();
                int k = output.FieldList.FindField("FREQUENCY") - cases.Count;
                for (int c = 0; c < cases.Count; c++) v[k + c] = g.Count > 0 ? g[0][cases[c]] : DBNull.Value;
                v[k + cases.Count] = g.Count;
                for (int s = 0; s < stats.Count; s++)
                {
                    var all = g.Select(r => r[stats[s].Key]).ToList();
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
                    int j = k + cases.Count + 1 + s;
                    try { v[j] = RowValues.ToFieldType(output.FieldList.Field(j), value); } catch (System.Runtime.InteropServices.COMException) { v[j] = DBNull.Value; }
                }
                output.Records.Add(v);
            }
            output.Save();
            return Done(name);
        }
    }
}
