// Stand-in for the host's type ESRI.ArcGIS.Geometry.BezierCurve: a curve kept as its vertices.
namespace ESRI.ArcGIS.Geometry
{
    [System.Runtime.InteropServices.ProgId("esriGeometry.BezierCurve")]
    public class BezierCurve : CurveBase, IBezierCurve, ISegment
    {
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryBezier3Curve; } }
    }
}
