// Stand-in for the host's type ESRI.ArcGIS.Geometry.IPolycurve2: a polycurve that splits at given points.
namespace ESRI.ArcGIS.Geometry
{
    public interface IPolycurve2 : IPolycurve
    {
        IEnumSplitPoint SplitAtPoints(IEnumVertex splitPoints, bool projectOntoSegments, bool createParts, double cutoffDistance);
    }
}
