// Helper of the stand-in (not a host type): conversion to and from NetTopologySuite geometries.
using System;
using System.Collections.Generic;
using System.Linq;
using NetTopologySuite.Geometries;
using NetTopologySuite.Algorithm;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>Converts the stand-in's geometries to NetTopologySuite's and back (rings clockwise for outer boundaries).</summary>
    internal static class Nts
    {
        internal static readonly GeometryFactory Factory = new GeometryFactory();

        private static Coordinate C(Point p)
        {
            return double.IsNaN(p.Z) ? new Coordinate(p.X, p.Y) : new CoordinateZ(p.X, p.Y, p.Z);
        }
        private static Coordinate[] Cs(IEnumerable<Point> pts) { return pts.Select(C).ToArray(); }
        private static Coordinate[] Closed(IEnumerable<Point> pts)
        {
            var c = Cs(pts).ToList();
            if (c.Count > 0 && !c[0].Equals2D(c[c.Count - 1])) c.Add(c[0].Copy());
            while (c.Count > 0 && c.Count < 4) c.Add(c[0].Copy());
            return c.ToArray();
        }

        internal static NetTopologySuite.Geometries.Geometry ToNts(IGeometry g)
        {
            switch (g)
            {
                case null: return Factory.CreateGeometryCollection();
                case Point p: return p.IsEmpty ? (NetTopologySuite.Geometries.Geometry)Factory.CreatePoint() : Factory.CreatePoint(C(p));
                case Envelope e:
                    if (e.IsEmpty) return Factory.CreatePolygon();
                    return Factory.ToGeometry(new NetTopologySuite.Geometries.Envelope(e.XMin, e.XMax, e.YMin, e.YMax));
                case Multipoint m: return Factory.CreateMultiPointFromCoords(Cs(m.AllPoints()));
                case Ring r: return Factory.CreatePolygon(Closed(r.AllPoints()));
                case CurveBase c: return Factory.CreateLineString(Cs(c.AllPoints()));
                case Polyline pl:
                    var lines = pl.Parts.Where(p => p.PointCount > 1).Select(p => Factory.CreateLineString(Cs(p.AllPoints()))).ToArray();
                    return lines.Length == 1 ? (NetTopologySuite.Geometries.Geometry)lines[0] : Factory.CreateMultiLineString(lines);
                case Polygon pg: return PolygonToNts(pg);
                case GeometryBag bag: return Factory.CreateGeometryCollection(bag.Items.Select(ToNts).ToArray());
            }
            throw new NotSupportedException("No conversion for " + g.GetType().Name);
        }

        private static NetTopologySuite.Geometries.Geometry PolygonToNts(Polygon pg)
        {
            var rings = pg.Parts.Where(p => p.PointCount > 2).Select(p => Factory.CreateLinearRing(Closed(p.AllPoints()))).ToList();
            var shells = rings.Where(r => !Orientation.IsCCW(r.CoordinateSequence)).ToList();
            var holes = rings.Where(r => Orientation.IsCCW(r.CoordinateSequence)).ToList();
            if (shells.Count == 0) { shells = holes; holes = new List<LinearRing>(); }
            var shellHoles = shells.ToDictionary(s => s, s => new List<LinearRing>());
            foreach (var h in holes)
            {
                var owner = shells.FirstOrDefault(s => Factory.CreatePolygon(s).Contains(Factory.CreatePoint(h.GetCoordinateN(0))));
                if (owner != null) shellHoles[owner].Add(h); else shellHoles[h] = new List<LinearRing>();
            }
            var polys = shellHoles.Select(kv => Factory.CreatePolygon(kv.Key, kv.Value.ToArray())).ToArray();
            return polys.Length == 1 ? (NetTopologySuite.Geometries.Geometry)polys[0] : Factory.CreateMultiPolygon(polys);
        }

        internal static esriGeometryType TypeOfDimension(esriGeometryDimension d, esriGeometryType own)
        {
            switch (d)
            {
                case esriGeometryDimension.esriGeometry0Dimension: return own == esriGeometryType.esriGeometryPoint ? own : esriGeometryType.esriGeometryMultipoint;
                case esriGeometryDimension.esriGeometry1Dimension: return esriGeometryType.esriGeometryPolyline;
                case esriGeometryDimension.esriGeometry2Dimension: return esriGeometryType.esriGeometryPolygon;
            }
            return own == esriGeometryType.esriGeometryEnvelope ? esriGeometryType.esriGeometryPolygon : own;
        }

        private static Point P(Coordinate c) { return new Point(c.X, c.Y) { Z = double.IsNaN(c.Z) ? double.NaN : c.Z }; }

        /// <summary>Builds a stand-in geometry of the wanted type from the parts of g that fit it.</summary>
        internal static GeometryBase FromNts(NetTopologySuite.Geometries.Geometry g, esriGeometryType type)
        {
            var flat = new List<NetTopologySuite.Geometries.Geometry>();
            Flatten(g, flat);
            switch (type)
            {
                case esriGeometryType.esriGeometryPoint:
                    var pt = flat.OfType<NetTopologySuite.Geometries.Point>().FirstOrDefault();
                    return pt == null || pt.IsEmpty ? new Point() : P(pt.Coordinate);
                case esriGeometryType.esriGeometryMultipoint:
                    var mp = new Multipoint();
                    foreach (var p in flat.OfType<NetTopologySuite.Geometries.Point>()) if (!p.IsEmpty) mp.Add(P(p.Coordinate));
                    return mp;
                case esriGeometryType.esriGeometryPolyline:
                case esriGeometryType.esriGeometryPath:
                case esriGeometryType.esriGeometryLine:
                    var pl = new Polyline();
                    foreach (var l in flat.OfType<LineString>())
                    {
                        var path = new Path();
                        foreach (var c in l.Coordinates) path.Add(P(c));
                        pl.Parts.Add(path);
                    }
                    return pl;
                case esriGeometryType.esriGeometryPolygon:
                case esriGeometryType.esriGeometryRing:
                case esriGeometryType.esriGeometryEnvelope:
                    var pg = new Polygon();
                    foreach (var poly in flat.OfType<NetTopologySuite.Geometries.Polygon>())
                    {
                        if (poly.IsEmpty) continue;
                        pg.Parts.Add(RingOf(poly.Shell, false));
                        foreach (var h in poly.Holes) pg.Parts.Add(RingOf(h, true));
                    }
                    return pg;
                case esriGeometryType.esriGeometryBag:
                    var bag = new GeometryBag();
                    foreach (var f in flat) bag.Items.Add(FromNts(f, TypeOf(f)));
                    return bag;
            }
            return FromNts(g, TypeOf(g));
        }

        internal static esriGeometryType TypeOf(NetTopologySuite.Geometries.Geometry g)
        {
            switch (g.Dimension)
            {
                case Dimension.Point: return g is NetTopologySuite.Geometries.Point ? esriGeometryType.esriGeometryPoint : esriGeometryType.esriGeometryMultipoint;
                case Dimension.Curve: return esriGeometryType.esriGeometryPolyline;
                case Dimension.Surface: return esriGeometryType.esriGeometryPolygon;
            }
            return esriGeometryType.esriGeometryBag;
        }

        private static Ring RingOf(LineString ls, bool hole)
        {
            var coords = ls.Coordinates;
            bool ccw = Orientation.IsCCW(coords);
            if (ccw != hole) coords = Enumerable.Reverse(coords).ToArray();
            var r = new Ring();
            foreach (var c in coords) r.Add(P(c));
            return r;
        }

        private static void Flatten(NetTopologySuite.Geometries.Geometry g, List<NetTopologySuite.Geometries.Geometry> into)
        {
            if (g == null) return;
            if (g is GeometryCollection gc) { for (int i = 0; i < gc.NumGeometries; i++) Flatten(gc.GetGeometryN(i), into); }
            else into.Add(g);
        }
    }
}
