// Stand-in for the host's geoprocessing tool SpatialJoin (analysis) of ESRI.ArcGIS.Geoprocessing.GeoProcessor.
using System.Collections.Generic;
using System.Linq;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>SpatialJoin (target_features, join_features, out_feature_class, JOIN_ONE_TO_ONE/JOIN_ONE_TO_MANY,
        /// KEEP_ALL/KEEP_COMMON, field mapping (not used), INTERSECT/WITHIN, search radius (INTERSECT: within it)): a new
        /// feature class of the target features (their selection where there is one) with Join_Count, TARGET_FID (and JOIN_FID one to
        /// many), the target's fields and the join features' fields (a name already there gets "_1", see Copy): one to one a row a
        /// target with its first match, one to many a row a match; KEEP_COMMON leaves out targets without a match.</summary>
        private IGeoProcessorResult ToolSpatialJoin(string name, IVariantArray values)
        {
            var target = InputTable(name, values, 0);
            var join = InputTable(name, values, 1);
            int tShape = ShapeField(target), jShape = ShapeField(join);
            if (tShape < 0 || jShape < 0) throw Failure(name, "The target and join inputs must hold features.");
            bool many = Text(values, 3).Trim().ToUpperInvariant() == "JOIN_ONE_TO_MANY";
            bool common = Text(values, 4).Trim().ToUpperInvariant() == "KEEP_COMMON";
            string match = Text(values, 6).Trim().ToUpperInvariant();
            if (match != "" && match != "INTERSECT" && match != "WITHIN") throw Failure(name, "The match option " + Text(values, 6) + " is not available here.");
            double d = SearchDistance(Text(values, 7), target.Fields.Field(tShape).GeometryDef?.SpatialReference);
            var fields = new Fields();
            var names = new List<string> { "Join_Count", "TARGET_FID" };
            if (many) names.Add("JOIN_FID");
            foreach (var n in names) fields.AddField(new Field { Name = n, Type = esriFieldType.esriFieldTypeInteger });
            fields.AddField((IField)((IClone)target.Fields.Field(tShape)).Clone());
            var map = new List<KeyValuePair<string, int>[]> { Copy(target, fields), Copy(join, fields) };
            string outName;
            var ws = OutputWorkspace(name, values, 2, out outName);
            var output = (Table)ws.CreateFeatureClass(outName, fields, null, null, esriFeatureType.esriFTSimple, target.Fields.Field(tShape).Name, "");
            var joins = new List<IRow>();
            var jc = join is ESRI.ArcGIS.Carto.IFeatureLayer jl ? (ICursor)jl.Search(null, false) : join.Search(null, false);
            for (var r = jc.NextRow(); r != null; r = jc.NextRow()) if (((IRowBuffer)r)[jShape] is ESRI.ArcGIS.Geometry.IGeometry g && !g.IsEmpty) joins.Add(r);
            int count = 0;
            var tc = target is ESRI.ArcGIS.Carto.IFeatureLayer tl ? (ICursor)tl.Search(null, false) : target.Search(null, false);
            for (var t = tc.NextRow(); t != null; t = tc.NextRow())
            {
                var shape = ((IRowBuffer)t)[tShape] as ESRI.ArcGIS.Geometry.IGeometry;
                if (shape == null || shape.IsEmpty) continue;
                var ts = ESRI.ArcGIS.Geometry.Nts.ToNts(shape);
                var found = joins.Where(j => { var js = ESRI.ArcGIS.Geometry.Nts.ToNts((ESRI.ArcGIS.Geometry.IGeometry)((IRowBuffer)j)[jShape]); return match == "WITHIN" ? ts.CoveredBy(js) : d > 0 ? ts.IsWithinDistance(js, d) : ts.Intersects(js); }).ToList();
                if (found.Count == 0 && common) continue;
                foreach (var j in many && found.Count > 0 ? found : new List<IRow> { found.FirstOrDefault() })
                {
                    var v = output.NewValues();
                    v[output.OidIndex] = output.NewOid();
                    v[output.FindField("Join_Count")] = j == null ? 0 : many ? 1 : found.Count;
                    v[output.FindField("TARGET_FID")] = t.OID;
                    if (many) v[output.FindField("JOIN_FID")] = j == null ? -1 : j.OID;
                    v[output.FindField(output.FieldList.Field(ShapeField(output)).Name)] = ((IClone)shape).Clone();
                    foreach (var m in map[0]) Put(output, v, m.Key, ((IRowBuffer)t)[m.Value]);
                    if (j != null) foreach (var m in map[1]) Put(output, v, m.Key, ((IRowBuffer)j)[m.Value]);
                    output.Records.Add(v);
                    count++;
                }
            }
            output.Save();
            return Done(name, count + " features written.");
        }

        private static void Put(Table output, object[] v, string field, object value)
        {
            int k = output.FindField(field);
            v[k] = RowValues.ToFieldType(output.FieldList.Field(k), value);
        }

        /// <summary>Adds the attribute fields of the input to the output fields (a name already there gets "_1", and where
        /// that is there too "_12", "_13", ...: a second join's HYDROID next to the first's HYDROID and HYDROID_1 is
        /// HYDROID_12, as 002's ArcHydroOp.DuplicateTerminalSinksFromGroupBasin.vb reads it): the pairs (output field name, input field position).</summary>
        private static KeyValuePair<string, int>[] Copy(ITable input, Fields fields)
        {
            var pairs = new List<KeyValuePair<string, int>>();
            for (int i = 0; i < input.Fields.FieldCount; i++)
            {
                var f = (IFieldEdit)((IClone)input.Fields.Field(i)).Clone();
                if (f.Type == esriFieldType.esriFieldTypeOID || f.Type == esriFieldType.esriFieldTypeGeometry) continue;
                string n = f.Name;
                for (int k = 1; Enumerable.Range(0, fields.FieldCount).Any(j => string.Equals(fields.Field(j).Name, n, System.StringComparison.OrdinalIgnoreCase)); k++) n = f.Name + "_1" + (k > 1 ? k.ToString() : "");
                f.Name_2 = n;
                fields.AddField((IField)f);
                pairs.Add(new KeyValuePair<string, int>(n, i));
            }
            return pairs.ToArray();
        }
    }
}
