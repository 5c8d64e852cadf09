// Stand-in for the host's ESRI.ArcGIS.Geometry.IPolygon4: a polygon (its rings by exterior ring).
namespace ESRI.ArcGIS.Geometry
{
    public interface IPolygon4 : IPolygon
    {
    }
}
