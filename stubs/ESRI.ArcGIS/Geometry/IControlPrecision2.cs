// Stand-in for the host's ESRI.ArcGIS.Geometry.IControlPrecision2: the precision of a spatial reference.
namespace ESRI.ArcGIS.Geometry
{
    public interface IControlPrecision2
    {
        bool IsHighPrecision { get; set; }
    }
}
