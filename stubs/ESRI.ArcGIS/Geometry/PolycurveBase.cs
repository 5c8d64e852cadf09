// Helper of the stand-in (not a host type): the shared base of polyline and polygon.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>A curve of several parts (paths of a polyline, rings of a polygon); the point and segment
    /// collections run over all parts in order.</summary>
    public abstract class PolycurveBase : GeometryBase, IPolycurve, IGeometryCollection, IPointCollection, IPointCollection2, ISegmentCollection, IZ, IHitTest, IPolycurveGeodetic
    {
        internal readonly List<CurveBase> Parts = new List<CurveBase>();
        internal abstract CurveBase NewPart();
        internal override IEnumerable<Point> AllPoints() { return Parts.SelectMany(p => p.Pts); }
        public override void SetEmpty() { Parts.Clear(); }
        private List<List<Point>> Lists { get { return Parts.Select(p => p.Pts).ToList(); } }
        protected override GeometryBase CopyCore()
        {
            var c = (PolycurveBase)Activator.CreateInstance(GetType());
            foreach (var p in Parts) c.Parts.Add(Convert(p, true));
            return c;
        }
        protected override void AssignFrom(GeometryBase copy)
        {
            Parts.Clear();
            if (copy is PolycurveBase pc) foreach (var p in pc.Parts) Parts.Add(Convert(p, true));
            else if (copy is CurveBase c) Parts.Add(Convert(c, true));
        }
        /// <summary>The part as this class keeps it (a path for a polyline, a ring for a polygon).</summary>
        private CurveBase Convert(CurveBase part, bool copy)
        {
            var want = NewPart();
            if (!copy && part.GetType() == want.GetType()) return part;
            want.Pts.AddRange(part.Pts.Select(p => p.Copy()));
            return want;
        }

        // IHitTest: the vertex (or a part's end point) nearest the query point, or the nearest point on the boundary,
        // within the search radius; its distance, part and segment (for a vertex: its index in the part).
        public bool HitTest(IPoint QueryPoint, double searchRadius, esriGeometryHitPartType geometryPart, IPoint hitPoint,
                            ref double hitDistance, ref int hitPartIndex, ref int hitSegmentIndex, ref bool bRightSide)
        {
            // Only vertex, end point and boundary hits are handled here. The midpoint, centroid
            // and surface part types, which ArcObjects supports, throw.
            Point best = null; double bestD = double.MaxValue; int bestPart = -1, bestSeg = -1; bool right = false;
            for (int pi = 0; pi < Parts.Count; pi++)
            {
                var pts = Parts[pi].Pts;
                if (geometryPart == esriGeometryHitPartType.esriGeometryPartBoundary)
                {
                    CurveMath.Nearest(new List<List<Point>> { pts }, QueryPoint.X, QueryPoint.Y, out var n, out var along, out var from, out var r);
                    if (n == null || from >= bestD) continue;
                    int seg = 0; double acc = 0;
                    for (int i = 0; i + 1 < pts.Count; i++) { double l = Math.Sqrt(Math.Pow(pts[i + 1].X - pts[i].X, 2) + Math.Pow(pts[i + 1].Y - pts[i].Y, 2)); if (acc + l >= along) { seg = i; break; } acc += l; seg = i; }
                    best = n; bestD = from; bestPart = pi; bestSeg = seg; right = r;
                }
                else if (geometryPart == esriGeometryHitPartType.esriGeometryPartVertex || geometryPart == esriGeometryHitPartType.esriGeometryPartEndpoint)
                {
                    for (int i = 0; i < pts.Count; i++)
                    {
                        if (geometryPart == esriGeometryHitPartType.esriGeometryPartEndpoint && i != 0 && i != pts.Count - 1) continue;
                        double d = Math.Sqrt(Math.Pow(pts[i].X - QueryPoint.X, 2) + Math.Pow(pts[i].Y - QueryPoint.Y, 2));
                        if (d < bestD) { best = pts[i]; bestD = d; bestPart = pi; bestSeg = i; right = false; }
                    }
                }
                else throw new NotSupportedException("The stand-in's hit test finds vertices, end points and the boundary.");
            }
            if (best == null || bestD > searchRadius) return false;
            if (hitPoint != null) { hitPoint.PutCoords(best.X, best.Y); hitPoint.Z = best.Z; hitPoint.SpatialReference = SpatialReference; }
            hitDistance = bestD; hitPartIndex = bestPart; hitSegmentIndex = bestSeg; bRightSide = right;
            return true;
        }

        // IPolycurveGeodetic: the sum of the geodesic lengths of the segments, the coordinates taken as longitude
        // and latitude in degrees on the spheroid of the curve's spatial reference (WGS 1984 when it names none).
        public double LengthGeodetic(esriGeodeticType geodeticType, ILinearUnit lengthUnit)
        {
            // geodeticType is ignored, so every segment is measured as a geodesic. ArcObjects also
            // measures loxodromes, great elliptic lines and normal section lines.
            var spheroid = (SpatialReference as IGeographicCoordinateSystem)?.Datum?.Spheroid as Spheroid;
            var geodesic = spheroid == null || spheroid.SemiMajorAxis <= 0 ? GeographicLib.Geodesic.WGS84 : new GeographicLib.Geodesic(spheroid.SemiMajorAxis, spheroid.Flattening);
            double meters = 0;
            foreach (var pts in Lists)
                for (int i = 0; i + 1 < pts.Count; i++)
                {
                    geodesic.Inverse(pts[i].Y, pts[i].X, pts[i + 1].Y, pts[i + 1].X, out double s12);
                    meters += s12;
                }
            return meters / (lengthUnit == null ? 1.0 : lengthUnit.MetersPerUnit);
        }

        // ICurve over all parts.
        public virtual double Length { get { return CurveMath.Length(Lists); } }
        public IPoint FromPoint
        {
            get { return Parts.Count == 0 || Parts[0].PointCount == 0 ? new Point() : Parts[0].Point(0); }
            set { if (Parts.Count == 0) Parts.Add(NewPart()); Parts[0].FromPoint = value; }
        }
        public IPoint ToPoint
        {
            get { var last = Parts.LastOrDefault(); return last == null || last.PointCount == 0 ? new Point() : last.Point(last.PointCount - 1); }
            set { if (Parts.Count == 0) Parts.Add(NewPart()); Parts[Parts.Count - 1].ToPoint = value; }
        }
        public bool IsClosed { get { return Parts.Count > 0 && Parts.All(p => p.IsClosed); } }
        public void QueryFromPoint(IPoint from) { var p = FromPoint; from.PutCoords(p.X, p.Y); from.Z = p.Z; }
        public void QueryToPoint(IPoint to) { var p = ToPoint; to.PutCoords(p.X, p.Y); to.Z = p.Z; }
        public void QueryPoint(esriSegmentExtension extension, double distanceAlongCurve, bool asRatio, IPoint outPoint)
        {
            var p = CurveMath.PointAt(Lists, asRatio ? distanceAlongCurve * Length : distanceAlongCurve, extension);
            outPoint.PutCoords(p.X, p.Y); outPoint.Z = p.Z; outPoint.M = p.M;
            outPoint.SpatialReference = SpatialReference;
        }
        public void QueryPointAndDistance(esriSegmentExtension extension, IPoint inPoint, bool asRatio, IPoint outPoint, ref double distanceAlongCurve, ref double distanceFromCurve, ref bool bRightSide)
        {
            CurveMath.Nearest(Lists, inPoint.X, inPoint.Y, out var n, out var along, out var from, out var right);
            if (outPoint != null) { outPoint.PutCoords(n.X, n.Y); outPoint.Z = n.Z; outPoint.SpatialReference = SpatialReference; }
            double len = Length;
            distanceAlongCurve = asRatio && len > 0 ? along / len : along;
            distanceFromCurve = from; bRightSide = right;
        }
        public void GetSubcurve(double fromDistance, double toDistance, bool asRatio, out ICurve outSubcurve)
        {
            double len = Length, f = asRatio ? fromDistance * len : fromDistance, t = asRatio ? toDistance * len : toDistance;
            var c = new Polyline { SpatialReference = SpatialReference };
            foreach (var part in CurveMath.Subcurve(Lists, f, t)) { var p = new Path(); p.Pts.AddRange(part); c.Parts.Add(p); }
            outSubcurve = c;
        }
        public void ReverseOrientation() { Parts.Reverse(); foreach (var p in Parts) p.ReverseOrientation(); }
        public void Generalize(double maxAllowableOffset)
        {
            var g = NetTopologySuite.Simplify.DouglasPeuckerSimplifier.Simplify(Nts.ToNts(this), maxAllowableOffset);
            AssignFrom(Nts.FromNts(g, GeometryType));
        }
        public void Densify(double maxSegmentLength, double maxDeviation)
        {
            // maxDeviation is ignored because here every segment is straight; in ArcObjects it
            // limits how far the densified curved segments may stray.
            if (maxSegmentLength <= 0) return;
            var g = NetTopologySuite.Densify.Densifier.Densify(Nts.ToNts(this), maxSegmentLength);
            AssignFrom(Nts.FromNts(g, GeometryType));
        }
        public void SplitAtDistance(double distance, bool asRatio, bool createPart, out bool splitHappened, out int newPartIndex, out int newSegmentIndex)
        {
            double d = asRatio ? distance * Length : distance, acc = 0;
            splitHappened = false; newPartIndex = 0; newSegmentIndex = 0;
            for (int pi = 0; pi < Parts.Count; pi++)
            {
                var pts = Parts[pi].Pts;
                for (int i = 1; i < pts.Count; i++)
                {
                    double l = Math.Sqrt(Math.Pow(pts[i].X - pts[i - 1].X, 2) + Math.Pow(pts[i].Y - pts[i - 1].Y, 2));
                    if (acc + l > d && d > acc)
                    {
                        var q = CurveMath.PointAt(new List<List<Point>> { new List<Point> { pts[i - 1], pts[i] } }, d - acc, esriSegmentExtension.esriNoExtension);
                        pts.Insert(i, q);
                        if (createPart)
                        {
                            var rest = NewPart();
                            rest.Pts.AddRange(pts.Skip(i).Select(p => p.Copy()));
                            pts.RemoveRange(i + 1, pts.Count - i - 1);
                            Parts.Insert(pi + 1, rest);
                            newPartIndex = pi + 1; newSegmentIndex = 0;
                        }
                        else { newPartIndex = pi; newSegmentIndex = i; }
                        splitHappened = true;
                        return;
                    }
                    acc += l;
                }
            }
        }

        // IGeometryCollection: the parts themselves.
        public int GeometryCount { get { return Parts.Count; } }
        public IGeometry Geometry(int index) { return Parts[index]; }
        public IGeometry get_Geometry(int index) { return Parts[index]; }
        public void AddGeometry(IGeometry inGeometry, [Optional] ref object before, [Optional] ref object after)
        {
            int at = PointListGeometry.Position(before, after, Parts.Count);
            if (inGeometry is PolycurveBase pc) { foreach (var p in pc.Parts) Parts.Insert(at++, Convert(p, true)); return; }
            if (inGeometry is Envelope e)
            {
                var r = NewPart();
                r.Pts.AddRange(new[] { new Point(e.XMin, e.YMin), new Point(e.XMin, e.YMax), new Point(e.XMax, e.YMax), new Point(e.XMax, e.YMin), new Point(e.XMin, e.YMin) });
                Parts.Insert(at, r); return;
            }
            Parts.Insert(at, Convert((CurveBase)inGeometry, false));
        }
        public void AddGeometryCollection(IGeometryCollection newGeometries)
        {
            object m = System.Reflection.Missing.Value, n = m;
            for (int i = 0; i < newGeometries.GeometryCount; i++) AddGeometry(newGeometries.Geometry(i), ref m, ref n);
        }
        public void InsertGeometries(int index, int count, ref IGeometry newGeometries)
        {
            // Adds only the one geometry newGeometries refers to and ignores count; ArcObjects
            // inserts count geometries from the array that starts there.
            object b = index, n = System.Reflection.Missing.Value;
            AddGeometry(newGeometries, ref b, ref n);
        }
        public void RemoveGeometries(int index, int count) { Parts.RemoveRange(index, count); }
        /// <summary>
        /// Does nothing here; in ArcObjects it tells the collection that its parts were edited in
        /// place.
        /// </summary>
        public void GeometriesChanged() { }

        // IPointCollection over all parts in order; new points go to the last part.
        public int PointCount { get { return Parts.Sum(p => p.Pts.Count); } }
        private (CurveBase part, int i) Locate(int index)
        {
            foreach (var p in Parts) { if (index < p.Pts.Count) return (p, index); index -= p.Pts.Count; }
            throw new ArgumentOutOfRangeException("index");
        }
        public IPoint Point(int index) { var l = Locate(index); var p = l.part.Pts[l.i].Copy(); p.SpatialReference = SpatialReference; return p; }
        public IPoint get_Point(int index) { return Point(index); }
        public IEnumVertex EnumVertices { get { return new EnumVertex(this); } }
        public void QueryPoint(int index, IPoint outPoint) { var p = Point(index); outPoint.PutCoords(p.X, p.Y); outPoint.Z = p.Z; outPoint.M = p.M; }
        private CurveBase LastPart { get { if (Parts.Count == 0) Parts.Add(NewPart()); return Parts[Parts.Count - 1]; } }
        public void AddPoint(IPoint inPoint, [Optional] ref object before, [Optional] ref object after)
        {
            int at = PointListGeometry.Position(before, after, PointCount);
            if (at >= PointCount) { LastPart.Pts.Add(PointListGeometry.Take(inPoint)); return; }
            var l = Locate(at);
            l.part.Pts.Insert(l.i, PointListGeometry.Take(inPoint));
        }
        public void AddPointCollection(IPointCollection newPoints)
        {
            for (int i = 0; i < newPoints.PointCount; i++) LastPart.Pts.Add(PointListGeometry.Take(newPoints.Point(i)));
        }
        public void InsertPoints(int index, int count, ref IPoint newPoints)
        {
            // Inserts only one point and ignores count, unlike ArcObjects, which inserts count
            // points from the array that starts at newPoints.
            object b = index, n = System.Reflection.Missing.Value;
            AddPoint(newPoints, ref b, ref n);
        }
        public void InsertPointCollection(int index, IPointCollection newPoints)
        {
            for (int i = 0; i < newPoints.PointCount; i++) { object b = index + i, n = System.Reflection.Missing.Value; AddPoint(newPoints.Point(i), ref b, ref n); }
        }
        public void UpdatePoint(int i, IPoint p) { var l = Locate(i); l.part.Pts[l.i] = PointListGeometry.Take(p); }
        public void ReplacePoints(int index, int comingIn, int goingAway, ref IPoint newPoints)
        {
            // comingIn is ignored and only one point goes in; ArcObjects inserts comingIn points
            // from the array at newPoints.
            RemovePoints(index, goingAway);
            InsertPoints(index, 1, ref newPoints);
        }
        public void RemovePoints(int index, int count)
        {
            for (int k = 0; k < count; k++) { var l = Locate(index); l.part.Pts.RemoveAt(l.i); }
            Parts.RemoveAll(p => p.Pts.Count == 0);
        }
        public void SetConstantZ(double zLevel) { foreach (var p in AllPoints()) p.Z = zLevel; }
        /// <summary>
        /// An empty body here; ArcObjects fills NaN Zs by interpolation or extrapolation.
        /// </summary>
        public void CalculateNonSimpleZs() { }

        // ISegmentCollection over all parts; a segment that starts where the last part ends continues it.
        public int SegmentCount { get { return Parts.Sum(p => p.SegmentCount); } }
        public ISegment Segment(int index)
        {
            foreach (var p in Parts) { if (index < p.SegmentCount) return p.Segment(index); index -= p.SegmentCount; }
            throw new ArgumentOutOfRangeException("index");
        }
        public ISegment get_Segment(int index) { return Segment(index); }
        public void AddSegment(ISegment inSegment, [Optional] ref object before, [Optional] ref object after)
        {
            // before and after are ignored, so the segment is always appended at the end;
            // ArcObjects inserts it at the given segment index.
            var seg = (CurveBase)inSegment;
            if (seg.Pts.Count == 0) return;
            if (Parts.Count == 0 || LastPart.Pts.Count == 0 || !CurveBase.Same(LastPart.Pts[LastPart.Pts.Count - 1], seg.Pts[0]))
            {
                if (Parts.Count == 0 || LastPart.Pts.Count > 0) Parts.Add(NewPart());
                LastPart.Pts.Add(seg.Pts[0].Copy());
            }
            foreach (var p in seg.Pts.Skip(1)) LastPart.Pts.Add(p.Copy());
        }
        public void AddSegmentCollection(ISegmentCollection newSegments)
        {
            object m = System.Reflection.Missing.Value, n = m;
            for (int i = 0; i < newSegments.SegmentCount; i++) AddSegment(newSegments.Segment(i), ref m, ref n);
        }
        public void RemoveSegments(int index, int count, bool closeGap)
        {
            foreach (var p in Parts)
            {
                if (index < p.SegmentCount) { p.RemoveSegments(index, count, closeGap); return; }
                index -= p.SegmentCount;
            }
        }
    }
}
