// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.FeatureIndexClass.
namespace ESRI.ArcGIS.Geodatabase
{
    public class FeatureIndexClass : FeatureIndex { }
}
