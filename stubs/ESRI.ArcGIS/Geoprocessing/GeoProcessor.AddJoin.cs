// Stand-in for the host's geoprocessing tool AddJoin (data management) of ESRI.ArcGIS.Geoprocessing.GeoProcessor,
// with the joins of layers and views and their joined rows, which CalculateField and SelectLayerByAttribute read.
using System;
using System.Collections.Generic;
using System.Globalization;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>A join: the rows of a table whose join field holds a row's in field value.</summary>
        private sealed class Join
        {
            internal string Name, InField, JoinField;
            internal ITable Table;
            internal bool KeepAll;
        }

        /// <summary>The joins of each layer or view, in the order they were added.</summary>
        private static readonly Dictionary<object, List<Join>> Joins = new Dictionary<object, List<Join>>();

        /// <summary>AddJoin (in_layer_or_view, in_field, join_table, join_field, KEEP_ALL/KEEP_COMMON): joins a table,
        /// layer or view to a layer or view; its fields are then named "table.field", as the layer's own are.</summary>
        private IGeoProcessorResult ToolAddJoin(string name, IVariantArray values)
        {
            object view = Named(values == null || values.Count < 1 ? null : values.Element(0));
            if (!(view is ESRI.ArcGIS.Carto.IFeatureLayer || view is TableView)) throw Failure(name, "The input " + Text(values, 0) + " is not a layer or table view.");
            var table = InputTable(name, values, 2);
            var join = new Join { Name = NameOf(table), Table = table, InField = Text(values, 1), JoinField = Text(values, 3),
                                  KeepAll = !string.Equals(Text(values, 4), "KEEP_COMMON", StringComparison.OrdinalIgnoreCase) };
            if (table.FindField(join.JoinField) < 0) throw Failure(name, "The join field " + join.JoinField + " does not exist in " + join.Name + ".");
            var first = Records(view, true, 1);
            if (first.Count > 0 && !first[0].Value.ContainsKey(join.InField)) throw Failure(name, "The input field " + join.InField + " does not exist.");
            lock (Joins)
            {
                if (!Joins.ContainsKey(view)) Joins[view] = new List<Join>();
                Joins[view].Add(join);
            }
            return Done(name);
        }

        /// <summary>The name a table's fields take in a join: its dataset's name (a layer's or view's: its table's).</summary>
        private static string NameOf(object table)
        {
            if (table is ESRI.ArcGIS.Carto.IFeatureLayer layer) table = layer.FeatureClass;
            if (table is TableView view) table = view.Table;
            return (table as IDataset)?.Name ?? "";
        }

        private static List<Join> JoinsOf(object view)
        {
            lock (Joins) return Joins.TryGetValue(view, out var list) ? new List<Join>(list) : new List<Join>();
        }

        /// <summary>The rows of a layer, view or table (all: also those not selected) with their values and those of
        /// the joined rows by "table.field" and, where no other field has the name, by "field" (a shape's area and length
        /// as Shape_Area and Shape_Length); a KEEP_COMMON join leaves out the rows it finds nothing for.</summary>
        private static List<KeyValuePair<IRow, Dictionary<string, object>>> Records(object view, bool all, int max = int.MaxValue)
        {
            var joins = JoinsOf(view);
            var lookups = new List<Dictionary<string, IRow>>();
            foreach (var j in joins)
            {
                var d = new Dictionary<string, IRow>();
                int k = j.Table.FindField(j.JoinField);
                var jc = j.Table is ESRI.ArcGIS.Carto.IFeatureLayer jl ? (ICursor)jl.Search(null, false) : j.Table.Search(null, false);
                for (var r = jc.NextRow(); r != null; r = jc.NextRow()) { string key = Key(((IRowBuffer)r)[k]); if (key != null && !d.ContainsKey(key)) d[key] = r; }
                lookups.Add(d);
            }
            ICursor c;
            if (view is LayerView lv) c = all ? lv.All(null) : ((ITable)lv).Search(null, false);
            else if (view is ESRI.ArcGIS.Carto.IFeatureLayer fl) c = all ? ((ITable)fl.FeatureClass).Search(null, false) : Selected(fl);
            else c = ((ITable)view).Search(null, false);
            string own = NameOf(view);
            var list = new List<KeyValuePair<IRow, Dictionary<string, object>>>();
            for (var row = c.NextRow(); row != null && list.Count < max; row = c.NextRow())
            {
                var rec = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                Put(rec, own, row);
                bool keep = true;
                for (int i = 0; i < joins.Count && keep; i++)
                {
                    object v;
                    IRow match = null;
                    if (rec.TryGetValue(joins[i].InField, out v)) { string key = Key(v); if (key != null) lookups[i].TryGetValue(key, out match); }
                    if (match != null) Put(rec, joins[i].Name, match);
                    else if (joins[i].KeepAll) Put(rec, joins[i].Name, null, joins[i].Table.Fields);
                    else keep = false;
                }
                if (keep) list.Add(new KeyValuePair<IRow, Dictionary<string, object>>(row, rec));
            }
            return list;
        }

        /// <summary>A layer's selected features where it has a selection, else all (as the host's tools take a layer).</summary>
        private static ICursor Selected(ESRI.ArcGIS.Carto.IFeatureLayer layer)
        {
            ICursor c;
            var sel = layer is LayerView ? null : (layer as ESRI.ArcGIS.Carto.IFeatureSelection)?.SelectionSet;
            if (sel == null || sel.Count == 0) return (ICursor)layer.Search(null, false);
            sel.Search(null, false, out c);
            return c;
        }

        private static void Put(Dictionary<string, object> rec, string prefix, IRow row, IFields fields = null)
        {
            fields = fields ?? row.Fields;
            for (int i = 0; i < fields.FieldCount; i++)
            {
                object v = row == null ? DBNull.Value : ((IRowBuffer)row)[i];
                Add(rec, prefix, fields.Field(i).Name, v);
                if (fields.FindField("Shape_Area") < 0 && v is ESRI.ArcGIS.Geometry.IArea a) Add(rec, prefix, "Shape_Area", a.Area);
                if (fields.FindField("Shape_Length") < 0 && v is ESRI.ArcGIS.Geometry.ICurve cv) Add(rec, prefix, "Shape_Length", cv.Length);
            }
        }

        private static void Add(Dictionary<string, object> rec, string prefix, string field, object value)
        {
            rec[prefix + "." + field] = value;
            if (!rec.ContainsKey(field)) rec[field] = value;
        }

        /// <summary>A join key: numbers by their value, text as it is (null for no value).</summary>
        private static string Key(object v)
        {
            if (v == null || v is DBNull) return null;
            if (v is string s) return s;
            try { return Convert.ToDouble(v, CultureInfo.InvariantCulture).ToString("R", CultureInfo.InvariantCulture); }
            catch (Exception) { return Convert.ToString(v, CultureInfo.InvariantCulture); }
        }
    }
}
