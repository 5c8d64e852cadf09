// Stand-in for the host's geoprocessing tool CopyRows (data management) of ESRI.ArcGIS.Geoprocessing.GeoProcessor,
// with what the data management tools of the GeoProcessor.<tool>.cs files beside it share: their values, their
// outputs (a catalog path folder\name in a workspace of the stand-in; an existing dataset is replaced) and the
// copying of rows by field name.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>CopyRows (in_rows, out_table): the rows of a table, view or layer (its selection where there is one)
        /// into a new table, the fields but the object ID and the shape by name (CopyFields).</summary>
        private IGeoProcessorResult ToolCopyRows(string name, IVariantArray values)
        {
            var input = InputTable(name, values, 0);
            var keys = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            var fields = CopyFields(input, false, keys);
            string outName;
            var ws = OutputWorkspace(name, values, 1, out outName);
            var output = ws.CreateTable(outName, fields, null, null, "");
            return Done(name, "Copied " + AppendRows(input, output, keys.Count > 0 ? keys : null) + " rows.");
        }

        /// <summary>The fields of a copy of the input, but the object ID (and the shape where shape is false). A layer or
        /// view with joins gives its own and the joined tables' fields ("table.field"), named table_field in the copy, as
        /// the host names them (the shape keeps its name); keys takes each copy's name with its "table.field".</summary>
        private static Fields CopyFields(ITable input, bool shape, Dictionary<string, string> keys)
        {
            var joins = JoinsOf(input);
            var owners = new List<KeyValuePair<string, IFields>> { new KeyValuePair<string, IFields>(NameOf(input), input.Fields) };
            foreach (var j in joins) owners.Add(new KeyValuePair<string, IFields>(j.Name, j.Table.Fields));
            var fields = new Fields();
            for (int k = 0; k < owners.Count; k++)
                for (int i = 0; i < owners[k].Value.FieldCount; i++)
                {
                    var f = (IFieldEdit)((IClone)owners[k].Value.Field(i)).Clone();
                    string table = owners[k].Key;
                    if (f.Type == esriFieldType.esriFieldTypeOID || (f.Type == esriFieldType.esriFieldTypeGeometry && (!shape || k > 0))) continue;
                    if (joins.Count > 0 && f.Type != esriFieldType.esriFieldTypeGeometry) { keys[table + "_" + f.Name] = table + "." + f.Name; f.Name_2 = table + "_" + f.Name; }
                    fields.AddField((IField)f);
                }
            return fields;
        }

        /// <summary>The value at the index as text ("" where there is none).</summary>
        private static string Text(IVariantArray values, int index)
        {
            return values == null || index >= values.Count || values.Element(index) == null ? "" : Convert.ToString(values.Element(index), System.Globalization.CultureInfo.InvariantCulture);
        }

        /// <summary>The failure of a tool as the host's geoprocessor throws it.</summary>
        private static COMException Failure(string name, string message)
        {
            return new COMException("Failed to execute (" + name + "). " + message);
        }

        /// <summary>The input table at the index (a table view or layer stays what it is).</summary>
        private static ITable InputTable(string name, IVariantArray values, int index)
        {
            object v = values == null || index >= values.Count ? null : values.Element(index);
            ITable t = null;
            try { var named = Named(v); t = named as ITable ?? TableOf(named); } catch (Exception) { }
            if (t == null) throw Failure(name, "The input " + Convert.ToString(v) + " does not exist.");
            return t;
        }

        /// <summary>The workspace of an output's catalog path (the values at index and, where given, index + 1 naming
        /// the dataset) and the dataset's name; an existing dataset of that name is deleted first, as the host does
        /// with its outputs where outputs may be overwritten (the jobs write their outputs again each run).</summary>
        private IFeatureWorkspace OutputWorkspace(string name, IVariantArray values, int index, out string outName, bool nameFollows = false)
        {
            string folder = Text(values, index).Replace('\\', '/').TrimEnd('/');
            if (nameFollows) outName = Workspace.Clean(Text(values, index + 1));
            else { outName = Workspace.Clean(folder); folder = System.IO.Path.GetDirectoryName(folder) ?? ""; }
            IFeatureWorkspace ws;
            try { ws = (IFeatureWorkspace)WorkspaceFactoryBase.FromProgID(null, folder).OpenFromFile(folder, 0); }
            catch (COMException) { throw Failure(name, "The output location " + folder + " does not exist."); }
            if (outName.Length == 0) throw Failure(name, "No output name is given.");
            lock (Views) Views.Remove(Text(values, index));
            foreach (var type in new[] { esriDatasetType.esriDTFeatureClass, esriDatasetType.esriDTTable })
            {
                if (!((IWorkspace2)ws).get_NameExists(type, outName)) continue;
                var existing = (IDataset)(type == esriDatasetType.esriDTFeatureClass ? (object)ws.OpenFeatureClass(outName) : ws.OpenTable(outName));
                existing.Delete();
            }
            return ws;
        }

        /// <summary>Appends the rows of the source to the target: each field of the target but the object ID takes the
        /// source's field of that name (the shape the source's shape) where there is one; gives the rows appended. With
        /// keys (a layer or view with joins, CopyFields) the source's joined rows, each field the value of its key.</summary>
        private static int AppendRows(ITable source, ITable target, Dictionary<string, string> keys = null)
        {
            var t = (Table)target;
            var map = new List<KeyValuePair<int, int>>();
            for (int j = 0; j < t.FieldList.FieldCount; j++)
            {
                var f = t.FieldList.Field(j);
                if (f.Type == esriFieldType.esriFieldTypeOID) continue;
                int i = f.Type == esriFieldType.esriFieldTypeGeometry ? ShapeField(source) : keys != null ? (keys.ContainsKey(f.Name) ? j : -1) : source.FindField(f.Name);
                if (i >= 0) map.Add(new KeyValuePair<int, int>(j, i));
            }
            int count = 0;
            foreach (var r in SourceRows(source, keys != null))
            {
                var v = t.NewValues();
                v[t.OidIndex] = t.NewOid();
                foreach (var m in map)
                {
                    var f = t.FieldList.Field(m.Key);
                    object value = r.Value != null && f.Type != esriFieldType.esriFieldTypeGeometry ? r.Value[keys[f.Name]] : ((IRowBuffer)r.Key)[m.Value];
                    if (f.Type == esriFieldType.esriFieldTypeGeometry) { v[m.Key] = value is IClone c ? c.Clone() : value ?? DBNull.Value; continue; }
                    try { v[m.Key] = RowValues.ToFieldType(f, value); } catch (COMException) { v[m.Key] = DBNull.Value; }
                }
                t.Records.Add(v);
                count++;
            }
            t.Save();
            return count;
        }

        /// <summary>The rows of a table, view or layer (its selection where there is one): joined, those Records gives
        /// with their own and their joined values; else each row alone.</summary>
        private static List<KeyValuePair<IRow, Dictionary<string, object>>> SourceRows(ITable input, bool joined)
        {
            if (joined) return Records(input, false);
            var rows = new List<KeyValuePair<IRow, Dictionary<string, object>>>();
            var cursor = input is ESRI.ArcGIS.Carto.IFeatureLayer layer ? (ICursor)layer.Search(null, false) : input.Search(null, false);
            for (var r = cursor.NextRow(); r != null; r = cursor.NextRow()) rows.Add(new KeyValuePair<IRow, Dictionary<string, object>>(r, null));
            return rows;
        }

        private static int ShapeField(ITable table)
        {
            for (int i = 0; i < table.Fields.FieldCount; i++) if (table.Fields.Field(i).Type == esriFieldType.esriFieldTypeGeometry) return i;
            return -1;
        }

        /// <summary>A tool's messages when it succeeded: what it did, then "Succeeded".</summary>
        private IGeoProcessorResult Done(string name, params string[] lines)
        {
            var messages = new GPMessages();
            foreach (var l in lines) messages.AddMessage(l);
            messages.AddMessage("Succeeded (" + name + ").");
            returnMessages = messages;
            return new GeoProcessorResult(messages);
        }
    }
}
