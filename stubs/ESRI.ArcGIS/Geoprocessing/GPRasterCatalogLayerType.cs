// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPRasterCatalogLayerType: the raster catalog layer data type (the class GPRasterCatalogLayerTypeClass under its coclass name).
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPRasterCatalogLayerType : GPRasterCatalogLayerTypeClass { }
}
