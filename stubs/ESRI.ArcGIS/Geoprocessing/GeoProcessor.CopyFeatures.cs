// Stand-in for the host's geoprocessing tool CopyFeatures (data management) of ESRI.ArcGIS.Geoprocessing.GeoProcessor.
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>CopyFeatures (in_features, out_feature_class): the features of a feature class or layer (its
        /// selection where there is one) into a new feature class of the same fields.</summary>
        private IGeoProcessorResult ToolCopyFeatures(string name, IVariantArray values)
        {
            return CopyFeatures(name, InputTable(name, values, 0), values, 1, false);
        }

        /// <summary>Copies the features of the input into a new feature class of its fields (CopyFields), named by the
        /// values from the index as OutputWorkspace takes them.</summary>
        private IGeoProcessorResult CopyFeatures(string name, ITable input, IVariantArray values, int index, bool nameFollows)
        {
            int shape = ShapeField(input);
            if (shape < 0) throw Failure(name, "The input " + Text(values, 0) + " has no features.");
            var keys = new System.Collections.Generic.Dictionary<string, string>(System.StringComparer.OrdinalIgnoreCase);
            var fields = CopyFields(input, true, keys);
            string outName;
            var ws = OutputWorkspace(name, values, index, out outName, nameFollows);
            var output = ws.CreateFeatureClass(outName, fields, null, null, esriFeatureType.esriFTSimple, input.Fields.Field(shape).Name, "");
            return Done(name, "Copied " + AppendRows(input, (ITable)output, keys.Count > 0 ? keys : null) + " features.");
        }
    }
}
