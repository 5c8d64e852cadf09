// Stand-in for the host's type ESRI.ArcGIS.Geometry.Line.
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>A straight segment from one point to another.</summary>
    [ProgId("esriGeometry.Line")]
    public class Line : CurveBase, ILine
    {
        public Line() { }
        internal Line(Point from, Point to) { Pts.Add(from); Pts.Add(to); }
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryLine; } }
        public double Angle { get { return Pts.Count < 2 ? 0 : Math.Atan2(Pts[1].Y - Pts[0].Y, Pts[1].X - Pts[0].X); } }
        public void PutCoords(IPoint from, IPoint to) { Pts.Clear(); Pts.Add(Take(from)); Pts.Add(Take(to)); }
        public void QueryCoords(IPoint from, IPoint to) { QueryFromPoint(from); QueryToPoint(to); }
    }
}
