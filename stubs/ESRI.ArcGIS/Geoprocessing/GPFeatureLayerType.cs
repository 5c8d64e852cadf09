// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType: the feature layer data type.
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPFeatureLayerType : ESRI.ArcGIS.Geodatabase.IGPDataType
    {
    }
}
