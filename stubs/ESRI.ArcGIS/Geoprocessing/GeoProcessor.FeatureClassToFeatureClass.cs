// Stand-in for the host's geoprocessing tool FeatureClassToFeatureClass (conversion) of ESRI.ArcGIS.Geoprocessing.GeoProcessor.
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>FeatureClassToFeatureClass (in_features, out_path, out_name, where_clause; field mapping and
        /// configuration keyword not used): the features of a feature class or layer (its selection where there is
        /// one) that the where clause selects into a new feature class out_name in out_path, as CopyFeatures copies
        /// them (through a layer MakeFeatureLayer makes of them, dropped after the copy).</summary>
        private IGeoProcessorResult ToolFeatureClassToFeatureClass(string name, IVariantArray values)
        {
            string view = "\u0001" + name + System.Guid.NewGuid().ToString("N");
            var make = new VarArray();
            make.Add(values == null || values.Count < 1 ? null : values.Element(0));
            make.Add(view);
            make.Add(Text(values, 3));
            ToolMakeFeatureLayer(name, make);
            try { return CopyFeatures(name, InputTable(name, make, 1), values, 1, true); }
            finally { lock (Views) Views.Remove(view); }
        }
    }
}
