// Stand-in for the host's GPFeatureRecordSetLayerType: the feature set data type.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPFeatureRecordSetLayerType : IGPDataType
    {
        public string Name { get { return "GPFeatureRecordSetLayerType"; } }
        public string DisplayName { get { return "Feature Set"; } }
        public IGPValue CreateValue(string text) { var v = new GPFeatureRecordSetLayerClass(); v.SetAsText(text); return v; }
    }
}
