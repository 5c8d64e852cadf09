// Stand-in for the host's type ESRI.ArcGIS.Carto.IRasterRenderer: a raster layer's renderer.
namespace ESRI.ArcGIS.Carto
{
    public interface IRasterRenderer
    {
        void Update();
        ESRI.ArcGIS.Geodatabase.IRaster Raster { get; set; }
    }
}
