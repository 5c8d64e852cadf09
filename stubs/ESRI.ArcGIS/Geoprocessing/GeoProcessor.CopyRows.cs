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
        /// into a new table, the fields but the object ID and the shape by name.</summary>
        private IGeoProcessorResult ToolCopyRows(string name, IVariantArray values)
        {
            var input = InputTable(name, values, 0);
            var fields = new Fields();
            for (int i = 0; i < input.Fields.FieldCount; i++)
            {
                var f = input.Fields.Field(i);
                if (f.Type != esriFieldType.esriFieldTypeOID && f.Type != esriFieldType.esriFieldTypeGeometry) fields.AddField((IField)((IClone)f).Clone());
            }
            string outName;
            var ws = OutputWorkspace(name, values, 1, out outName);
            var output = ws.CreateTable(outName, fields, null, null, "");
            return Done(name, "Copied " + AppendRows(input, output) + " rows.");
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
        /// source's field of that name (the shape the source's shape) where there is one; gives the rows appended.</summary>
        private static int AppendRows(ITable source, ITable target)
        {
            var t = (Table)target;
            var map = new List<KeyValuePair<int, int>>();
            for (int j = 0; j < t.FieldList.FieldCount; j++)
            {
                var f = t.FieldList.Field(j);
                if (f.Type == esriFieldType.esriFieldTypeOID) continue;
                int i = f.Type == esriFieldType.esriFieldTypeGeometry ? ShapeField(source) : source.FindField(f.Name);
                if (i >= 0) map.Add(new KeyValuePair<int, int>(j, i));
            }
            int count = 0;
            var cursor = source is ESRI.ArcGIS.Carto.IFeatureLayer layer ? (ICursor)layer.Search(null, false) : source.Search(null, false);
            for (var row = cursor.NextRow(); row != null; row = cursor.NextRow())
            {
                var v = t.NewValues();
                v[t.OidIndex] = t.NewOid();
                foreach (var m in map)
                {
                    var f = t.FieldList.Field(m.Key);
                    object value = ((IRowBuffer)row)[m.Value];
                    if (f.Type == esriFieldType.esriFieldTypeGeometry) { v[m.Key] = value is IClone c ? c.Clone() : value ?? DBNull.Value; continue; }
                    try { v[m.Key] = RowValues.ToFieldType(f, value); } catch (COMException) { v[m.Key] = DBNull.Value; }
                }
                t.Records.Add(v);
                count++;
            }
            t.Save();
            return count;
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
