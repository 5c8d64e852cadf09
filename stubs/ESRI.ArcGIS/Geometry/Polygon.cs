// Stand-in for the host's type ESRI.ArcGIS.Geometry.Polygon.
using System;
using System.Linq;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>An area bounded by rings: outer rings clockwise, holes counter-clockwise.</summary>
    [ProgId("esriGeometry.Polygon")]
    [System.Runtime.InteropServices.Guid("00A5CB42-52DA-11D0-A8F2-00608C85EDE5")]
    public class Polygon : PolycurveBase, IPolygon, IPolygon4, IArea
    {
        internal override CurveBase NewPart() { return new Ring(); }
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryPolygon; } }
        public override esriGeometryDimension Dimension { get { return esriGeometryDimension.esriGeometry2Dimension; } }
        public override double Length { get { return Parts.Sum(p => p.Length); } }
        public int ExteriorRingCount { get { return Parts.OfType<Ring>().Count(r => r.IsExterior); } }
        public void Close() { foreach (var r in Parts.OfType<Ring>()) r.Close(); }
        /// <summary>
        /// ArcObjects keeps each ring's from/to point when it simplifies through this call; this
        /// stub just runs Simplify, so ring start points can move.
        /// </summary>
        public void SimplifyPreserveFromTo() { Simplify(); }
        /// <summary>Closes the rings and orients them as outer boundaries and holes.</summary>
        public override void Simplify()
        {
            Close();
            Parts.RemoveAll(p => p.Pts.Count < 4);
            if (Parts.Count > 0)
            {
                // Repairs an invalid shape with the NetTopologySuite Buffer(0), not ArcObjects'
                // own topological simplify, so vertices and ring order can come out differently.
                var g = Nts.ToNts(this);
                if (!g.IsValid) g = g.Buffer(0);
                var sr = SpatialReference;
                AssignFrom(Nts.FromNts(g, esriGeometryType.esriGeometryPolygon));
                SpatialReference = sr;
            }
            base.Simplify();
        }
        public double Area { get { return IsEmpty ? 0 : Nts.ToNts(this).Area; } }
        public IPoint Centroid { get { var p = new Point(); QueryCentroid(p); return p; } }
        public IPoint LabelPoint { get { var p = new Point(); QueryLabelPoint(p); return p; } }
        public void QueryCentroid(IPoint outPoint)
        {
            if (IsEmpty) { outPoint.SetEmpty(); return; }
            var c = Nts.ToNts(this).Centroid; outPoint.PutCoords(c.X, c.Y); outPoint.SpatialReference = SpatialReference;
        }
        public void QueryLabelPoint(IPoint outPoint)
        {
            if (IsEmpty) { outPoint.SetEmpty(); return; }
            var c = Nts.ToNts(this).InteriorPoint; outPoint.PutCoords(c.X, c.Y); outPoint.SpatialReference = SpatialReference;
        }
    }
}
