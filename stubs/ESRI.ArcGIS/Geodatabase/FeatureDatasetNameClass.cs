// Stand-in for the host's ESRI.ArcGIS.Geodatabase.FeatureDatasetNameClass: FeatureDatasetName under its COM class name.
namespace ESRI.ArcGIS.Geodatabase
{
    public class FeatureDatasetNameClass : FeatureDatasetName
    {
    }
}
