// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.PointToEID: keeps its settings; finding network
// elements near a point needs a geometric network, which is not available here.
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.NetworkAnalysis
{
    public class PointToEID : IPointToEID
    {
        public IGeometricNetwork GeometricNetwork { get; set; }
        public IMap SourceMap { get; set; }
        public double SnapTolerance { get; set; }
        public void GetNearestEdge(IPoint location, out int nearestEdgeEID, out IPoint outPoint, out double percent) { throw new COMException("Geometric networks are not available."); }
        public void GetNearestJunction(IPoint location, out int nearestJunctionEID, out IPoint outPoint) { throw new COMException("Geometric networks are not available."); }
    }
}
