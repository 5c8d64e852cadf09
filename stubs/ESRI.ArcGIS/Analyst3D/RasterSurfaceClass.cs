// Stand-in for the host's type ESRI.ArcGIS.Analyst3D.RasterSurfaceClass.
namespace ESRI.ArcGIS.Analyst3D
{
    public class RasterSurfaceClass : RasterSurface { }
}
