// Stand-in for the host's geoprocessing tool Append (data management) of ESRI.ArcGIS.Geoprocessing.GeoProcessor.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>Append (inputs ";"-separated, target, TEST/NO_TEST): the rows of each input added to the target,
        /// fields by name. TEST (the default) requires the target's fields in each input.</summary>
        private IGeoProcessorResult ToolAppend(string name, IVariantArray values)
        {
            var target = InputTable(name, values, 1);
            bool test = !string.Equals(Text(values, 2), "NO_TEST", StringComparison.OrdinalIgnoreCase);
            var inputs = values.Element(0) is string ? (object[])Text(values, 0).Split(';') : new[] { values.Element(0) };
            int count = 0;
            foreach (var i in inputs)
            {
                if (i is string s && s.Trim().Length == 0) continue;
                var arr = new VarArray();
                arr.Add(i is string t ? t.Trim() : i);
                var input = InputTable(name, arr, 0);
                if (test)
                {
                    for (int k = 0; k < target.Fields.FieldCount; k++)
                    {
                        var f = target.Fields.Field(k);
                        if (f.Type != esriFieldType.esriFieldTypeOID && f.Type != esriFieldType.esriFieldTypeGeometry && input.FindField(f.Name) < 0)
                            throw Failure(name, "The input " + Convert.ToString(i) + " lacks the target's field " + f.Name + ".");
                    }
                }
                count += AppendRows(input, TargetTable(target));
            }
            return Done(name, "Appended " + count + " rows.");
        }

        /// <summary>The stand-in's table under a layer or view written to.</summary>
        private static ITable TargetTable(ITable t)
        {
            if (t is ESRI.ArcGIS.Carto.IFeatureLayer layer) return (ITable)layer.FeatureClass;
            return t is TableView v ? v.Table : t;
        }
    }
}
