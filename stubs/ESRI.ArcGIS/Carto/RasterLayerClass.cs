// Stand-in for the host's type ESRI.ArcGIS.Carto.RasterLayerClass.
namespace ESRI.ArcGIS.Carto
{
    public class RasterLayerClass : RasterLayer { }
}
