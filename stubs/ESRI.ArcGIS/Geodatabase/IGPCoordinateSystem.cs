// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPCoordinateSystem: a coordinate system value.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPCoordinateSystem : IGPValue
    {
        ESRI.ArcGIS.Geometry.ISpatialReference SpatialReference { get; set; }
    }
}
