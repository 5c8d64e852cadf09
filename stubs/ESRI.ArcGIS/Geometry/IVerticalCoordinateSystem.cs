// Stand-in for the host's type ESRI.ArcGIS.Geometry.IVerticalCoordinateSystem.
namespace ESRI.ArcGIS.Geometry
{
    public interface IVerticalCoordinateSystem
    {
        ILinearUnit CoordinateUnit { get; }
    }
}
