// Stand-in for the host's geoprocessing tool MakeQueryTable (data management) of ESRI.ArcGIS.Geoprocessing.GeoProcessor.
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
        /// <summary>MakeQueryTable (in_table ";"-separated, out_table, key_field_option, key_field, fields
        /// "table.field 'alias'" ";"-separated, where_clause): the rows of the tables joined where the clause (its
        /// fields named table.field) holds, with the fields listed (named by their aliases; without a list all fields).
        /// The result is kept by its name, as the host's view, in a dBASE table of a folder of its own.</summary>
        private IGeoProcessorResult ToolMakeQueryTable(string name, IVariantArray values)
        {
            string outView = Text(values, 1).Trim();
            if (outView.Length == 0) throw Failure(name, "No output table name is given.");
            // The tables, each with the name its fields go by (the dataset's name).
            var tables = new List<KeyValuePair<string, ITable>>();
            foreach (var part in Text(values, 0).Split(';'))
            {
                if (part.Trim().Length == 0) continue;
                var arr = new VarArray();
                arr.Add(part.Trim());
                var t = InputTable(name, arr, 0);
                var ds = (t is TableView v ? v.Table : t) as IDataset;
                tables.Add(new KeyValuePair<string, ITable>(ds != null ? ds.Name : Workspace.Clean(part), t));
            }
            // Every combination of the tables' rows, with a column "table.field" for each field.
            var dt = new DataTable { CaseSensitive = false, Locale = System.Globalization.CultureInfo.InvariantCulture };
            var source = new List<IField>();
            foreach (var t in tables)
                for (int i = 0; i < t.Value.Fields.FieldCount; i++)
                {
                    var f = t.Value.Fields.Field(i);
                    // Geometry fields are left out, so the result is always a plain table; the
                    // host tool makes a feature layer where a shape field is listed.
                    if (f.Type == esriFieldType.esriFieldTypeGeometry || dt.Columns.Contains(t.Key + "." + f.Name)) { source.Add(null); continue; }
                    dt.Columns.Add(t.Key + "." + f.Name, ColumnType(f.Type));
                    source.Add(f);
                }
            var rows = new List<object[]> { new object[0] };
            foreach (var t in tables)
            {
                var these = new List<object[]>();
                var c = t.Value.Search(null, false);
                for (var r = c.NextRow(); r != null; r = c.NextRow())
                    these.Add(Enumerable.Range(0, t.Value.Fields.FieldCount).Select(i => ((IRowBuffer)r)[i]).ToArray());
                rows = rows.SelectMany(a => these.Select(b => a.Concat(b).ToArray())).ToList();
            }
            foreach (var r in rows)
                dt.Rows.Add(Enumerable.Range(0, r.Length).Where(i => source[i] != null).Select(i => r[i] ?? DBNull.Value).ToArray());
            string where = Text(values, 5);
            foreach (var col in dt.Columns.Cast<DataColumn>().Select(c => c.ColumnName).OrderByDescending(n => n.Length))
                where = Regex.Replace(where, @"(?<![\w\[.])" + Regex.Escape(col) + @"(?![\w\]])", "[" + col + "]", RegexOptions.IgnoreCase);
            DataRow[] hits;
            // The clause goes through DataTable.Select, whose expression syntax is not the SQL
            // that the host tool hands to the database, so SQL functions it lacks fail here as an
            // invalid statement.
            try { hits = dt.Select(where); }
            catch (Exception e) when (e is EvaluateException || e is SyntaxErrorException) { throw Failure(name, "An invalid SQL statement was used: " + Text(values, 5) + " (" + e.Message + ")"); }
            // The fields listed, by their aliases.
            var columns = new List<KeyValuePair<string, string>>();
            foreach (var item in Text(values, 4).Split(';'))
            {
                var m = Regex.Match(item.Trim(), @"^(\S+)(?:\s+'?([^']*)'?)?$");
                if (!m.Success) continue;
                var col = dt.Columns.Cast<DataColumn>().FirstOrDefault(c => string.Equals(c.ColumnName, m.Groups[1].Value, StringComparison.OrdinalIgnoreCase));
                if (col == null) throw Failure(name, "The field " + m.Groups[1].Value + " does not exist.");
                columns.Add(new KeyValuePair<string, string>(col.ColumnName, m.Groups[2].Value.Length > 0 ? m.Groups[2].Value : col.ColumnName.Substring(col.ColumnName.IndexOf('.') + 1)));
            }
            if (columns.Count == 0)
                foreach (DataColumn c in dt.Columns) columns.Add(new KeyValuePair<string, string>(c.ColumnName, c.ColumnName.Substring(c.ColumnName.IndexOf('.') + 1)));
            var fields = new Fields();
            var fieldOf = source.Where(f => f != null).ToList();
            foreach (var c in columns)
            {
                if (fields.FindField(c.Value) >= 0) continue;
                var f = (Field)((IClone)fieldOf[dt.Columns.IndexOf(c.Key)]).Clone();
                // The key_field_option and key_field arguments are read nowhere here; each row
                // gets a new object ID of the output table, where the host tool takes its key from
                // those arguments or adds a virtual one.
                if (f.Type == esriFieldType.esriFieldTypeOID) { f.Type = esriFieldType.esriFieldTypeInteger; f.Editable = true; f.Required = false; }
                f.Name = c.Value;
                f.AliasName = c.Value;
                fields.AddField(f);
            }
            var folder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "gp_views", Guid.NewGuid().ToString("N"));
            System.IO.Directory.CreateDirectory(folder);
            var ws = (IFeatureWorkspace)new ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory().OpenFromFile(folder, 0);
            var table = (Table)ws.CreateTable(Workspace.Clean(outView), fields, null, null, "");
            foreach (var hit in hits)
            {
                var v = table.NewValues();
                v[table.OidIndex] = table.NewOid();
                foreach (var c in columns)
                {
                    int j = table.FieldList.FindField(c.Value);
                    try { v[j] = RowValues.ToFieldType(table.FieldList.Field(j), hit[c.Key]); } catch (System.Runtime.InteropServices.COMException) { v[j] = DBNull.Value; }
                }
                table.Records.Add(v);
            }
            table.Save();
            lock (Views) Views[outView] = table;
            return Done(name, hits.Length + " rows.");
        }

        private static Type ColumnType(esriFieldType type)
        {
            switch (type)
            {
                case esriFieldType.esriFieldTypeSmallInteger: return typeof(short);
                case esriFieldType.esriFieldTypeInteger: case esriFieldType.esriFieldTypeOID: return typeof(int);
                case esriFieldType.esriFieldTypeSingle: return typeof(float);
                case esriFieldType.esriFieldTypeDouble: return typeof(double);
                case esriFieldType.esriFieldTypeDate: return typeof(DateTime);
                default: return typeof(string);
            }
        }
    }
}
