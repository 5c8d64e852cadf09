// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPRasterCatalogLayerTypeClass: the raster catalog layer data type.
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPRasterCatalogLayerTypeClass : ESRI.ArcGIS.Geodatabase.IGPDataType
    {
    }
}
