// Stand-in for the host's type ESRI.ArcGIS.Geometry.VerticalCoordinateSystem.
namespace ESRI.ArcGIS.Geometry
{
    /// <summary>A vertical coordinate system: its unit of height.</summary>
    public class VerticalCoordinateSystem : IVerticalCoordinateSystem
    {
        public ILinearUnit CoordinateUnit { get; set; }
    }
}
