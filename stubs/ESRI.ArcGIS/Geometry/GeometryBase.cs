// Helper of the stand-in (not a host type): the shared base of the geometry classes.
using System;
using System.Collections.Generic;
using System.Linq;
using ESRI.ArcGIS.esriSystem;
using NetTopologySuite.Operation.Distance;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>What all geometries of the stand-in share: spatial reference, envelope, cloning and the
    /// few topological and relational operations, done by NetTopologySuite on a converted copy.</summary>
    public abstract class GeometryBase : IGeometry2, IClone, ITopologicalOperator4, IRelationalOperator2, IProximityOperator, IZAware, IMAware
    {
        public ISpatialReference SpatialReference { get; set; }
        public bool ZAware { get; set; }
        public bool MAware { get; set; }
        public bool ZSimple { get { return AllPoints().All(p => !double.IsNaN(p.Z)); } }
        /// <summary>
        /// Always true here, while ArcObjects reports false when any M value is NaN.
        /// </summary>
        public bool MSimple { get { return true; } }
        public void DropZs() { foreach (var p in AllPoints()) p.Z = double.NaN; }
        public void DropMs() { foreach (var p in AllPoints()) p.M = double.NaN; }

        public abstract esriGeometryType GeometryType { get; }
        public abstract esriGeometryDimension Dimension { get; }
        /// <summary>The points that make the geometry (the stored ones, not copies).</summary>
        internal abstract IEnumerable<Point> AllPoints();
        public virtual bool IsEmpty { get { return !AllPoints().Any(); } }
        public abstract void SetEmpty();
        /// <summary>A deep copy of this geometry's coordinates into a new geometry of the same class.</summary>
        protected abstract GeometryBase CopyCore();

        public IEnvelope Envelope
        {
            get
            {
                if (this is Envelope me) return (IEnvelope)me.Clone();
                var env = new Envelope { SpatialReference = SpatialReference };
                foreach (var p in AllPoints()) env.Include(p.X, p.Y, p.Z);
                return env;
            }
        }
        public void QueryEnvelope(IEnvelope outEnvelope)
        {
            var e = Envelope;
            if (e.IsEmpty) { outEnvelope.SetEmpty(); return; }
            outEnvelope.PutCoords(e.XMin, e.YMin, e.XMax, e.YMax);
            outEnvelope.SpatialReference = SpatialReference;
        }
        // No projection engine: the coordinates stay as they are and the geometry takes the new reference.
        public void Project(ISpatialReference newReferenceSystem) { SpatialReference = newReferenceSystem; }
        /// <summary>
        /// Does nothing here, while ArcObjects rounds the coordinates to the resolution of the
        /// spatial reference.
        /// </summary>
        public void SnapToSpatialReference() { }
        /// <summary>
        /// As with Project, the coordinates are not transformed and the direction, transformation
        /// and densify arguments are ignored, while ArcObjects reprojects the coordinates.
        /// </summary>
        public void ProjectEx(ISpatialReference newReferenceSystem, esriTransformDirection direction, IGeoTransformation geoTransformation, bool bAngularDensify, double maxSegmentLength, double maxDeviation) { SpatialReference = newReferenceSystem; }
        public void GeoNormalize() { }

        public IClone Clone()
        {
            var c = CopyCore();
            c.SpatialReference = SpatialReference; c.ZAware = ZAware; c.MAware = MAware;
            return c;
        }
        public void Assign(IClone src)
        {
            var g = (GeometryBase)src;
            AssignFrom(g.CopyCore());
            SpatialReference = g.SpatialReference; ZAware = g.ZAware; MAware = g.MAware;
        }
        /// <summary>Takes over the coordinates of a copy of the same class.</summary>
        protected abstract void AssignFrom(GeometryBase copy);
        public bool IsEqual(IClone other) { return other is IGeometry g && Equals(g); }
        public bool IsIdentical(IClone other) { return ReferenceEquals(this, other); }

        // ITopologicalOperator through NetTopologySuite.
        public bool IsKnownSimple { get; set; }
        public bool IsKnownSimple_2 { set { IsKnownSimple = value; } }
        public bool IsSimple { get { return IsEmpty || Nts.ToNts(this).IsValid; } }
        /// <summary>
        /// Only sets the flag and leaves the coordinates as they are, while ArcObjects changes the
        /// geometry itself, for example by fixing ring orientation and removing self-intersections.
        /// </summary>
        public virtual void Simplify() { IsKnownSimple = true; }
        public IGeometry Boundary { get { return Result(Nts.ToNts(this).Boundary, Dimension == esriGeometryDimension.esriGeometry2Dimension ? esriGeometryType.esriGeometryPolyline : esriGeometryType.esriGeometryMultipoint); } }
        public IGeometry Buffer(double distance) { return Result(Nts.ToNts(this).Buffer(distance), esriGeometryType.esriGeometryPolygon); }
        public IGeometry Intersect(IGeometry other, esriGeometryDimension resultDimension)
        {
            var r = Nts.ToNts(this).Intersection(Nts.ToNts(other));
            return Result(r, Nts.TypeOfDimension(resultDimension, GeometryType));
        }
        public IGeometry Union(IGeometry other) { return JoinPaths(Result(Nts.ToNts(this).Union(Nts.ToNts(other)), ResultType)); }
        public IGeometry Difference(IGeometry other) { return Result(Nts.ToNts(this).Difference(Nts.ToNts(other)), ResultType); }
        public IGeometry SymmetricDifference(IGeometry other) { return Result(Nts.ToNts(this).SymmetricDifference(Nts.ToNts(other)), ResultType); }
        public IGeometry ConvexHull() { return Result(Nts.ToNts(this).ConvexHull(), esriGeometryType.esriGeometryPolygon); }
        public void Clip(IEnvelope clipperEnvelope)
        {
            var r = (GeometryBase)Result(Nts.ToNts(this).Intersection(Nts.ToNts(clipperEnvelope)), ResultType);
            AssignFrom(r);
        }
        public void QueryClipped(IEnvelope clipperEnvelope, IGeometry clippedGeometry)
        {
            var r = (GeometryBase)Result(Nts.ToNts(this).Intersection(Nts.ToNts(clipperEnvelope)), ResultType);
            ((GeometryBase)clippedGeometry).AssignFrom(r);
        }
        public void Cut(IPolyline cutter, out IGeometry leftGeom, out IGeometry rightGeom)
        {
            // Splits by the cutter's line; the pieces on the cutter's left go to leftGeom, the others to rightGeom.
            var me = Nts.ToNts(this);
            var cut = Nts.ToNts(cutter);
            NetTopologySuite.Geometries.Geometry pieces;
            if (Dimension == esriGeometryDimension.esriGeometry2Dimension)
            {
                var poly = new NetTopologySuite.Operation.Polygonize.Polygonizer();
                poly.Add(me.Boundary.Union(cut));
                var parts = poly.GetPolygons().Where(p => me.Contains(p.InteriorPoint)).ToArray();
                pieces = Nts.Factory.BuildGeometry(parts);
            }
            else pieces = me.Difference(cut).Union(me.Intersection(cut));
            var left = new List<NetTopologySuite.Geometries.Geometry>();
            var right = new List<NetTopologySuite.Geometries.Geometry>();
            var curve = (ICurve)cutter;
            for (int i = 0; i < pieces.NumGeometries; i++)
            {
                var g = pieces.GetGeometryN(i);
                var c = g.InteriorPoint.Coordinate;
                double along = 0, from = 0; bool rightSide = false;
                curve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, new Point(c.X, c.Y), false, new Point(), ref along, ref from, ref rightSide);
                (rightSide ? right : left).Add(g);
            }
            leftGeom = Result(Nts.Factory.BuildGeometry(left), ResultType);
            rightGeom = Result(Nts.Factory.BuildGeometry(right), ResultType);
        }
        public void ConstructUnion(IEnumGeometry geometries)
        {
            var all = new List<NetTopologySuite.Geometries.Geometry>();
            if (!IsEmpty) all.Add(Nts.ToNts(this));
            geometries.Reset();
            for (var g = geometries.Next(); g != null; g = geometries.Next()) all.Add(Nts.ToNts(g));
            var u = NetTopologySuite.Operation.Union.UnaryUnionOp.Union(all);
            AssignFrom((GeometryBase)JoinPaths(Result(u ?? Nts.Factory.CreateGeometryCollection(), ResultType)));
        }
        /// <summary>As the host's union of lines: a path that ends where another starts, with no third path meeting
        /// there, goes on as one path with it.</summary>
        private static IGeometry JoinPaths(IGeometry g)
        {
            var parts = (g as Polyline)?.Parts;
            if (parts == null) return g;
            Func<Point, Point, bool> at = (p, q) => p.X == q.X && p.Y == q.Y;
            for (bool again = true; again; )
            {
                again = false;
                foreach (var a in parts)
                {
                    var end = a.Pts[a.Pts.Count - 1];
                    var b = parts.FirstOrDefault(p => p != a && at(p.Pts[0], end));
                    if (b == null || parts.Sum(p => (at(p.Pts[0], end) ? 1 : 0) + (at(p.Pts[p.Pts.Count - 1], end) ? 1 : 0)) != 2) continue;
                    a.Pts.AddRange(b.Pts.Skip(1)); parts.Remove(b); again = true; break;
                }
            }
            return g;
        }
        private esriGeometryType ResultType
        {
            get { return GeometryType == esriGeometryType.esriGeometryEnvelope ? esriGeometryType.esriGeometryPolygon : GeometryType; }
        }
        private IGeometry Result(NetTopologySuite.Geometries.Geometry g, esriGeometryType type)
        {
            var r = Nts.FromNts(g, type);
            r.SpatialReference = SpatialReference;
            return r;
        }

        // IRelationalOperator and IProximityOperator through NetTopologySuite.
        public bool Contains(IGeometry other) { return Nts.ToNts(this).Covers(Nts.ToNts(other)); }
        public bool Within(IGeometry other) { return Nts.ToNts(this).CoveredBy(Nts.ToNts(other)); }
        public bool Disjoint(IGeometry other) { return Nts.ToNts(this).Disjoint(Nts.ToNts(other)); }
        public bool Touches(IGeometry other) { return Nts.ToNts(this).Touches(Nts.ToNts(other)); }
        public bool Overlaps(IGeometry other) { return Nts.ToNts(this).Overlaps(Nts.ToNts(other)); }
        public bool Crosses(IGeometry other) { return Nts.ToNts(this).Crosses(Nts.ToNts(other)); }
        public bool Equals(IGeometry other)
        {
            if (other == null) return false;
            if (IsEmpty || ((IGeometry)other).IsEmpty) return IsEmpty && other.IsEmpty;
            return Nts.ToNts(this).EqualsTopologically(Nts.ToNts(other));
        }
        public bool Relation(IGeometry other, string relationDescription)
        {
            string d = relationDescription ?? "";
            int a = d.IndexOf('\''), b = d.LastIndexOf('\'');
            if (a >= 0 && b > a) d = d.Substring(a + 1, b - a - 1);
            return Nts.ToNts(this).Relate(Nts.ToNts(other), d.Replace(" ", ""));
        }
        public double ReturnDistance(IGeometry other) { return Nts.ToNts(this).Distance(Nts.ToNts(other)); }
        public IPoint ReturnNearestPoint(IPoint p, esriSegmentExtension extension)
        {
            var r = new Point(); QueryNearestPoint(p, extension, r); return r;
        }
        /// <summary>
        /// extension is ignored here, so the nearest point never lies on an extended segment as it
        /// can in ArcObjects.
        /// </summary>
        public void QueryNearestPoint(IPoint p, esriSegmentExtension extension, IPoint nearest)
        {
            var c = DistanceOp.NearestPoints(Nts.ToNts(this), Nts.ToNts(p))[0];
            nearest.PutCoords(c.X, c.Y);
            nearest.SpatialReference = SpatialReference;
        }
    }
}
