// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.IPointToEID.
using System;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.NetworkAnalysis
{
    public interface IPointToEID
    {
        IGeometricNetwork GeometricNetwork { get; set; }
        IMap SourceMap { get; set; }
        double SnapTolerance { get; set; }
        void GetNearestEdge(IPoint location, out int nearestEdgeEID, out IPoint outPoint, out double percent);
        void GetNearestJunction(IPoint location, out int nearestJunctionEID, out IPoint outPoint);
    }
}
