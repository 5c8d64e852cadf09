// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPRasterLayerType: the raster layer data type.
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPRasterLayerType : ESRI.ArcGIS.Geodatabase.IGPDataType
    {
    }
}
