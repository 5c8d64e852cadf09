// Stand-in for the host's geoprocessing tool SelectLayerByAttribute (data management) of
// ESRI.ArcGIS.Geoprocessing.GeoProcessor, with the where clauses over a joined layer's fields ("table.field").
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text.RegularExpressions;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>SelectLayerByAttribute (in_layer, NEW_SELECTION/ADD_TO_SELECTION/REMOVE_FROM_SELECTION/
        /// SUBSET_SELECTION/SWITCH_SELECTION/CLEAR_SELECTION, where_clause): the layer's features the where clause
        /// selects (all where there is none), joined fields included, combined with its selection.</summary>
        private IGeoProcessorResult ToolSelectLayerByAttribute(string name, IVariantArray values)
        {
            var layer = Named(values == null || values.Count < 1 ? null : values.Element(0)) as ESRI.ArcGIS.Carto.IFeatureLayer;
            if (layer == null || layer.FeatureClass == null) throw Failure(name, "The input " + Text(values, 0) + " is not a layer.");
            var selection = (ESRI.ArcGIS.Carto.IFeatureSelection)layer;
            string type = Text(values, 1).Trim().ToUpperInvariant();
            if (type.Length == 0) type = "NEW_SELECTION";
            var old = new HashSet<int>(((SelectionSet)selection.SelectionSet).Ids);
            List<int> found;
            try { found = Matching(layer, Text(values, 2)); }
            catch (Exception e) when (e is System.Runtime.InteropServices.COMException || e is EvaluateException || e is SyntaxErrorException)
            { throw Failure(name, "An invalid SQL statement was used: " + Text(values, 2) + " (" + e.Message + ")"); }
            IEnumerable<int> ids;
            switch (type)
            {
                case "NEW_SELECTION": ids = found; break;
                case "ADD_TO_SELECTION": ids = old.Concat(found); break;
                case "REMOVE_FROM_SELECTION": ids = old.Where(i => !found.Contains(i)); break;
                case "SUBSET_SELECTION": ids = found.Where(old.Contains); break;
                case "SWITCH_SELECTION": ids = Matching(layer, "").Where(i => !old.Contains(i)); break;
                case "CLEAR_SELECTION": ids = new int[0]; break;
                default: throw Failure(name, "The selection type " + Text(values, 1) + " is not valid.");
            }
            var set = new SelectionSet((Table)layer.FeatureClass, ids);
            selection.SelectionSet = set;
            return Done(name, set.Count + " features selected.");
        }

        /// <summary>The object IDs of the layer's features (whatever is selected) the where clause selects.</summary>
        private static List<int> Matching(ESRI.ArcGIS.Carto.IFeatureLayer layer, string where)
        {
            var records = Records(layer, true);
            if (string.IsNullOrWhiteSpace(where) || records.Count == 0) return records.Select(r => r.Key.OID).ToList();
            var dt = new DataTable { CaseSensitive = false, Locale = System.Globalization.CultureInfo.InvariantCulture };
            var names = records.Count == 0 ? new List<string>() : records[0].Value.Keys.ToList();
            foreach (var n in names)
            {
                var v = records.Select(r => r.Value[n]).FirstOrDefault(x => x != null && !(x is DBNull));
                if (v == null || v is string || v.GetType().IsPrimitive || v is DateTime || v is decimal) dt.Columns.Add(n, v == null ? typeof(string) : v.GetType());
            }
            dt.Columns.Add("__oid", typeof(int));
            foreach (var r in records)
            {
                var row = dt.NewRow();
                foreach (DataColumn col in dt.Columns) if (col.ColumnName != "__oid") row[col] = r.Value[col.ColumnName] ?? DBNull.Value;
                row["__oid"] = r.Key.OID;
                dt.Rows.Add(row);
            }
            return dt.Select(Qualified(Table.Sql(where))).Select(r => (int)r["__oid"]).ToList();
        }

        /// <summary>Puts the qualified names (table.field) of a where clause outside its strings and brackets in brackets,
        /// as System.Data's expressions take them.</summary>
        private static string Qualified(string where)
        {
            return Regex.Replace(where, @"'(?:[^']|'')*'|\[[^\]]*\]|(?<![\w.])([A-Za-z_]\w*(?:[.:][A-Za-z_]\w*)+)",
                m => m.Groups[1].Success ? "[" + m.Value + "]" : m.Value);
        }
    }
}
