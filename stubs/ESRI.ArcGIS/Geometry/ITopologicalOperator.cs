// Stand-in for the host's type ESRI.ArcGIS.Geometry.ITopologicalOperator.
using System;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>
    /// IsKnownSimple is settable here; the host's interop sets only via IsKnownSimple_2.
    /// </summary>
    public interface ITopologicalOperator
    {
        bool IsKnownSimple { get; set; }
        bool IsKnownSimple_2 { set; }
        IGeometry Boundary { get; }
        IGeometry Buffer(double distance);
        IGeometry Intersect(IGeometry other, esriGeometryDimension resultDimension);
        IGeometry Union(IGeometry other);
        IGeometry Difference(IGeometry other);
        IGeometry SymmetricDifference(IGeometry other);
        IGeometry ConvexHull();
        void Simplify();
        void Clip(IEnvelope clipperEnvelope);
        void QueryClipped(IEnvelope clipperEnvelope, IGeometry clippedGeometry);
        void Cut(IPolyline cutter, out IGeometry leftGeom, out IGeometry rightGeom);
        void ConstructUnion(IEnumGeometry geometries);
    }
}
