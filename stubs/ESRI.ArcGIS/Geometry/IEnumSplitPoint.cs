// Stand-in for the host's type ESRI.ArcGIS.Geometry.IEnumSplitPoint: the split points IPolycurve2.SplitAtPoints reports.
namespace ESRI.ArcGIS.Geometry
{
    public interface IEnumSplitPoint
    {
        bool SplitHappened { get; }
        void Reset();
    }
}
