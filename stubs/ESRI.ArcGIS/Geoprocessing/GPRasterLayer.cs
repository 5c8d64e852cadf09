// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPRasterLayer: a raster layer value (its text is the raster's catalog path).
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPRasterLayer : GPString, IGPRasterLayer
    {
        public override ESRI.ArcGIS.Geodatabase.IGPDataType DataType { get { return new GPRasterLayerType(); } }
    }
}
