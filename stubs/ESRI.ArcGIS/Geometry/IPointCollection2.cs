// Stand-in for the host's type ESRI.ArcGIS.Geometry.IPointCollection2: a point collection (the members callers use are IPointCollection's).
namespace ESRI.ArcGIS.Geometry
{
    public interface IPointCollection2 : IPointCollection
    {
    }
}
