// Stand-in for the host's type ESRI.ArcGIS.Geometry.Ring.
using System;
using System.Runtime.InteropServices;
using NetTopologySuite.Algorithm;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>A closed path: one part of a polygon (clockwise for an outer boundary).</summary>
    [ProgId("esriGeometry.Ring")]
    public class Ring : CurveBase, IRing, IArea
    {
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryRing; } }
        public void Close() { if (Pts.Count > 0 && !Same(Pts[0], Pts[Pts.Count - 1])) Pts.Add(Pts[0].Copy()); }
        private NetTopologySuite.Geometries.Polygon AsPolygon() { return (NetTopologySuite.Geometries.Polygon)Nts.ToNts(this); }
        public bool IsExterior { get { return Pts.Count < 3 || !Orientation.IsCCW(AsPolygon().Shell.CoordinateSequence); } }
        public override double Length
        {
            get { double l = base.Length; if (Pts.Count > 2 && !IsClosed) l += Math.Sqrt(Math.Pow(Pts[0].X - Pts[Pts.Count - 1].X, 2) + Math.Pow(Pts[0].Y - Pts[Pts.Count - 1].Y, 2)); return l; }
        }
        public double Area { get { return Pts.Count < 3 ? 0 : (IsExterior ? 1 : -1) * AsPolygon().Area; } }
        public IPoint Centroid { get { var p = new Point(); QueryCentroid(p); return p; } }
        public IPoint LabelPoint { get { var p = new Point(); QueryLabelPoint(p); return p; } }
        public void QueryCentroid(IPoint outPoint) { var c = AsPolygon().Centroid; outPoint.PutCoords(c.X, c.Y); }
        public void QueryLabelPoint(IPoint outPoint) { var c = AsPolygon().InteriorPoint; outPoint.PutCoords(c.X, c.Y); }
    }
}
