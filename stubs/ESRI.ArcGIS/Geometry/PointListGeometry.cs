// Helper of the stand-in (not a host type): the shared base of the single-list geometries.
using System;
using System.Collections.Generic;
using System.Linq;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>A geometry made of one list of points (multipoint, path, ring, line), with IPointCollection on it.</summary>
    public abstract class PointListGeometry : GeometryBase, IPointCollection, IZ
    {
        internal readonly List<Point> Pts = new List<Point>();
        internal override IEnumerable<Point> AllPoints() { return Pts; }
        internal void Add(Point p) { Pts.Add(p); }
        public override void SetEmpty() { Pts.Clear(); }
        public int PointCount { get { return Pts.Count; } }
        public IPoint Point(int index) { var p = Pts[index].Copy(); p.SpatialReference = SpatialReference; return p; }
        public IPoint get_Point(int index) { return Point(index); }
        public IEnumVertex EnumVertices { get { return new EnumVertex(this); } }
        public void QueryPoint(int index, IPoint outPoint) { var p = Pts[index]; outPoint.PutCoords(p.X, p.Y); outPoint.Z = p.Z; outPoint.M = p.M; }
        internal static Point Take(IPoint p) { return new Point { X = p.X, Y = p.Y, Z = p.Z, M = p.M, ID = p.ID }; }
        internal static int Position(object before, object after, int count)
        {
            if (before != null && !(before is System.Reflection.Missing) && !(before is DBNull)) return Convert.ToInt32(before);
            if (after != null && !(after is System.Reflection.Missing) && !(after is DBNull)) return Convert.ToInt32(after) + 1;
            return count;
        }
        public void AddPoint(IPoint inPoint, [System.Runtime.InteropServices.Optional] ref object before, [System.Runtime.InteropServices.Optional] ref object after)
        {
            Pts.Insert(Position(before, after, Pts.Count), Take(inPoint));
        }
        public void AddPointCollection(IPointCollection newPoints)
        {
            for (int i = 0; i < newPoints.PointCount; i++) Pts.Add(Take(newPoints.Point(i)));
        }
        /// <summary>
        /// Inserts only the point newPoints refers to and ignores count; ArcObjects inserts count
        /// points from the array that starts there.
        /// </summary>
        public void InsertPoints(int index, int count, ref IPoint newPoints) { Pts.Insert(index, Take(newPoints)); }
        public void InsertPointCollection(int index, IPointCollection newPoints)
        {
            for (int i = 0; i < newPoints.PointCount; i++) Pts.Insert(index + i, Take(newPoints.Point(i)));
        }
        public void UpdatePoint(int i, IPoint p) { Pts[i] = Take(p); }
        /// <summary>
        /// Inserts one point and ignores comingIn; ArcObjects puts in comingIn points from the
        /// array that starts at newPoints.
        /// </summary>
        public void ReplacePoints(int index, int comingIn, int goingAway, ref IPoint newPoints)
        {
            Pts.RemoveRange(index, goingAway);
            Pts.Insert(index, Take(newPoints));
        }
        public void RemovePoints(int index, int count) { Pts.RemoveRange(index, count); }
        public void SetConstantZ(double zLevel) { foreach (var p in Pts) p.Z = zLevel; }
        /// <summary>
        /// Does nothing here; ArcObjects fills NaN Zs by interpolating or extrapolating from
        /// neighbouring vertices.
        /// </summary>
        public void CalculateNonSimpleZs() { }
        protected override GeometryBase CopyCore()
        {
            var c = (PointListGeometry)Activator.CreateInstance(GetType());
            c.Pts.AddRange(Pts.Select(p => p.Copy()));
            return c;
        }
        protected override void AssignFrom(GeometryBase copy)
        {
            Pts.Clear();
            Pts.AddRange(copy.AllPoints().Select(p => p.Copy()));
        }
    }
}
