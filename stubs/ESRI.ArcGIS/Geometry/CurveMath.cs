// Helper of the stand-in (not a host type): curve measurements on lists of points.
using System;
using System.Collections.Generic;
using System.Linq;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>Lengths, points along, nearest places and pieces of curves made of straight segments (one list of points a part).</summary>
    internal static class CurveMath
    {
        private static double Dist(Point a, Point b) { return Math.Sqrt((a.X - b.X) * (a.X - b.X) + (a.Y - b.Y) * (a.Y - b.Y)); }
        internal static double Length(IEnumerable<List<Point>> parts)
        {
            double l = 0;
            foreach (var p in parts) for (int i = 1; i < p.Count; i++) l += Dist(p[i - 1], p[i]);
            return l;
        }
        private static Point Lerp(Point a, Point b, double t)
        {
            return new Point(a.X + (b.X - a.X) * t, a.Y + (b.Y - a.Y) * t)
            { Z = double.IsNaN(a.Z) || double.IsNaN(b.Z) ? a.Z : a.Z + (b.Z - a.Z) * t, M = double.IsNaN(a.M) || double.IsNaN(b.M) ? a.M : a.M + (b.M - a.M) * t };
        }
        internal static Point PointAt(List<List<Point>> parts, double d, esriSegmentExtension ext)
        {
            var segs = new List<(Point a, Point b)>();
            foreach (var p in parts) for (int i = 1; i < p.Count; i++) segs.Add((p[i - 1], p[i]));
            if (segs.Count == 0) return parts.SelectMany(p => p).Select(p => p.Copy()).FirstOrDefault() ?? new Point();
            double len = segs.Sum(s => Dist(s.a, s.b));
            if (d < 0)
            {
                var s0 = segs[0]; double l0 = Dist(s0.a, s0.b);
                return (ext & esriSegmentExtension.esriExtendTangentAtFrom) != 0 && l0 > 0 ? Lerp(s0.a, s0.b, d / l0) : s0.a.Copy();
            }
            if (d > len)
            {
                var sn = segs[segs.Count - 1]; double ln = Dist(sn.a, sn.b);
                return (ext & esriSegmentExtension.esriExtendTangentAtTo) != 0 && ln > 0 ? Lerp(sn.a, sn.b, 1 + (d - len) / ln) : sn.b.Copy();
            }
            double acc = 0;
            foreach (var s in segs)
            {
                double l = Dist(s.a, s.b);
                if (acc + l >= d) return l > 0 ? Lerp(s.a, s.b, (d - acc) / l) : s.a.Copy();
                acc += l;
            }
            return segs[segs.Count - 1].b.Copy();
        }
        /// <summary>The nearest place on the curve: point, distance along, distance from, right side.</summary>
        internal static void Nearest(List<List<Point>> parts, double x, double y, out Point nearest, out double along, out double from, out bool right)
        {
            nearest = null; along = 0; from = double.MaxValue; right = false;
            double acc = 0;
            foreach (var p in parts)
            {
                if (p.Count == 1 && nearest == null) { nearest = p[0].Copy(); from = Math.Sqrt((p[0].X - x) * (p[0].X - x) + (p[0].Y - y) * (p[0].Y - y)); }
                for (int i = 1; i < p.Count; i++)
                {
                    Point a = p[i - 1], b = p[i];
                    double dx = b.X - a.X, dy = b.Y - a.Y, l2 = dx * dx + dy * dy, l = Math.Sqrt(l2);
                    double t = l2 > 0 ? ((x - a.X) * dx + (y - a.Y) * dy) / l2 : 0;
                    t = Math.Max(0, Math.Min(1, t));
                    var q = Lerp(a, b, t);
                    double d = Math.Sqrt((q.X - x) * (q.X - x) + (q.Y - y) * (q.Y - y));
                    if (d < from)
                    {
                        from = d; nearest = q; along = acc + t * l;
                        right = dx * (y - a.Y) - dy * (x - a.X) < 0;
                    }
                    acc += l;
                }
            }
            if (nearest == null) { nearest = new Point(); from = 0; }
        }
        /// <summary>The pieces of each part between two distances along the whole curve.</summary>
        internal static List<List<Point>> Subcurve(List<List<Point>> parts, double d0, double d1)
        {
            var result = new List<List<Point>>();
            double acc = 0;
            foreach (var p in parts)
            {
                List<Point> cur = null;
                for (int i = 1; i < p.Count; i++)
                {
                    Point a = p[i - 1], b = p[i];
                    double l = Dist(a, b), s = acc, e = acc + l;
                    acc = e;
                    if (e < d0 || s > d1) continue;
                    double t0 = l > 0 ? Math.Max(0, (d0 - s) / l) : 0, t1 = l > 0 ? Math.Min(1, (d1 - s) / l) : 1;
                    if (cur == null) { cur = new List<Point> { Lerp(a, b, t0) }; }
                    cur.Add(Lerp(a, b, t1));
                }
                if (cur != null) result.Add(cur);
            }
            return result;
        }
    }
}
