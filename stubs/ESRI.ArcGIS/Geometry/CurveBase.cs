// Helper of the stand-in (not a host type): the shared base of path, ring and line.
using System;
using System.Collections.Generic;
using System.Linq;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>A single curve of straight segments: path, ring or line.</summary>
    public abstract class CurveBase : PointListGeometry, ICurve, ISegmentCollection
    {
        public override esriGeometryDimension Dimension { get { return esriGeometryDimension.esriGeometry1Dimension; } }
        private List<List<Point>> Me { get { return new List<List<Point>> { Pts }; } }
        public virtual double Length { get { return CurveMath.Length(Me); } }
        public IPoint FromPoint
        {
            get { return Pts.Count == 0 ? new Point() : Point(0); }
            set { if (Pts.Count == 0) Pts.Add(Take(value)); else Pts[0] = Take(value); }
        }
        public IPoint ToPoint
        {
            get { return Pts.Count == 0 ? new Point() : Point(Pts.Count - 1); }
            set { if (Pts.Count < 2) Pts.Add(Take(value)); else Pts[Pts.Count - 1] = Take(value); }
        }
        public bool IsClosed { get { return Pts.Count > 2 && Pts[0].X == Pts[Pts.Count - 1].X && Pts[0].Y == Pts[Pts.Count - 1].Y; } }
        public void QueryFromPoint(IPoint from) { if (Pts.Count > 0) QueryPoint(0, from); }
        public void QueryToPoint(IPoint to) { if (Pts.Count > 0) QueryPoint(Pts.Count - 1, to); }
        public void QueryPoint(esriSegmentExtension extension, double distanceAlongCurve, bool asRatio, IPoint outPoint)
        {
            var p = CurveMath.PointAt(Me, asRatio ? distanceAlongCurve * Length : distanceAlongCurve, extension);
            outPoint.PutCoords(p.X, p.Y); outPoint.Z = p.Z; outPoint.M = p.M;
        }
        public void QueryPointAndDistance(esriSegmentExtension extension, IPoint inPoint, bool asRatio, IPoint outPoint, ref double distanceAlongCurve, ref double distanceFromCurve, ref bool bRightSide)
        {
            CurveMath.Nearest(Me, inPoint.X, inPoint.Y, out var n, out var along, out var from, out var right);
            if (outPoint != null) { outPoint.PutCoords(n.X, n.Y); outPoint.Z = n.Z; }
            distanceAlongCurve = asRatio && Length > 0 ? along / Length : along;
            distanceFromCurve = from; bRightSide = right;
        }
        public void GetSubcurve(double fromDistance, double toDistance, bool asRatio, out ICurve outSubcurve)
        {
            double f = asRatio ? fromDistance * Length : fromDistance, t = asRatio ? toDistance * Length : toDistance;
            var c = new Path { SpatialReference = SpatialReference };
            foreach (var part in CurveMath.Subcurve(Me, f, t)) c.Pts.AddRange(part);
            outSubcurve = c;
        }
        public void ReverseOrientation() { Pts.Reverse(); }
        public int SegmentCount { get { return Math.Max(0, Pts.Count - 1); } }
        public ISegment Segment(int index) { return new Line(Pts[index].Copy(), Pts[index + 1].Copy()) { SpatialReference = SpatialReference }; }
        public ISegment get_Segment(int index) { return Segment(index); }
        /// <summary>
        /// before and after are ignored here, so the segment always goes on the end; ArcObjects
        /// inserts it at the place they name.
        /// </summary>
        public void AddSegment(ISegment inSegment, [System.Runtime.InteropServices.Optional] ref object before, [System.Runtime.InteropServices.Optional] ref object after)
        {
            var seg = (CurveBase)inSegment;
            if (Pts.Count == 0 || !Same(Pts[Pts.Count - 1], seg.Pts[0])) Pts.Add(seg.Pts[0].Copy());
            foreach (var p in seg.Pts.Skip(1)) Pts.Add(p.Copy());
        }
        public void AddSegmentCollection(ISegmentCollection newSegments)
        {
            object m = System.Reflection.Missing.Value, n = m;
            for (int i = 0; i < newSegments.SegmentCount; i++) AddSegment(newSegments.Segment(i), ref m, ref n);
        }
        public void RemoveSegments(int index, int count, bool closeGap) { Pts.RemoveRange(index + 1, Math.Min(count, Pts.Count - index - 1)); }
        internal static bool Same(Point a, Point b) { return a.X == b.X && a.Y == b.Y; }
    }
}
