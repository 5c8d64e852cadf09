// Stand-in for the host's type ESRI.ArcGIS.Carto.IRasterRenderer2: a raster renderer that adapts to another raster.
namespace ESRI.ArcGIS.Carto
{
    public interface IRasterRenderer2 : IRasterRenderer
    {
        void AdaptRaster(object raster);
    }
}
