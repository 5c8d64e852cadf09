// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.IGPRasterLayer: a raster layer value of a parameter.
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPRasterLayer : ESRI.ArcGIS.Geodatabase.IGPValue
    {
    }
}
