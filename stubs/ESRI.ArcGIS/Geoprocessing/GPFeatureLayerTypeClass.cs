// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPFeatureLayerTypeClass: the feature layer data type (COM class name).
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPFeatureLayerTypeClass : GPFeatureLayerType
    {
    }
}
