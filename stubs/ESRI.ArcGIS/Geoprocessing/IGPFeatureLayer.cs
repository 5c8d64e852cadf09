// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.IGPFeatureLayer: a feature layer value of a parameter.
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPFeatureLayer : ESRI.ArcGIS.Geodatabase.IGPValue
    {
    }
}
