// Stand-in for the host's type ESRI.ArcGIS.Geometry.ISpatialReference3.
namespace ESRI.ArcGIS.Geometry
{
    public interface ISpatialReference3 : ISpatialReference2
    {
        IVerticalCoordinateSystem VerticalCoordinateSystem { get; }
    }
}
