// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.IGPFeatureLayerType: the feature layer data type.
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPFeatureLayerType : ESRI.ArcGIS.Geodatabase.IGPDataType
    {
    }
}
