// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.IGPRasterCatalogLayer: a raster catalog layer value.
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPRasterCatalogLayer : ESRI.ArcGIS.Geodatabase.IGPValue
    {
    }
}
