// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPRasterLayerTypeClass: the raster layer data type (COM class name).
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPRasterLayerTypeClass : GPRasterLayerType
    {
    }
}
