// Stand-in for the host's ESRI.ArcGIS.Geodatabase.DEFeatureDatasetTypeClass: the feature dataset data type (values are paths).
namespace ESRI.ArcGIS.Geodatabase
{
    public class DEFeatureDatasetTypeClass : IGPDataType
    {
        public string Name { get { return "DEFeatureDatasetType"; } }
        public string DisplayName { get { return "Feature Dataset"; } }
        public IGPValue CreateValue(string text) { var v = new ESRI.ArcGIS.Geoprocessing.GPString(); v.SetAsText(text); return v; }
    }
}
