// Stand-in for the host's type ESRI.ArcGIS.Geometry.Envelope.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>A rectangle parallel to the axes; empty until its corners are put.</summary>
    [ProgId("esriGeometry.Envelope")]
    [System.Runtime.InteropServices.Guid("30707212-52D5-11D0-A8F2-00608C85EDE5")]
    public class Envelope : GeometryBase, IEnvelope, IEnvelope2, IArea
    {
        public double XMin { get; set; } = double.NaN;
        public double YMin { get; set; } = double.NaN;
        public double XMax { get; set; } = double.NaN;
        public double YMax { get; set; } = double.NaN;
        public double ZMin { get; set; } = double.NaN;
        public double ZMax { get; set; } = double.NaN;
        public double MMin { get; set; } = double.NaN;
        public double MMax { get; set; } = double.NaN;
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryEnvelope; } }
        public override esriGeometryDimension Dimension { get { return esriGeometryDimension.esriGeometry2Dimension; } }
        public override bool IsEmpty { get { return double.IsNaN(XMin) || double.IsNaN(YMin) || double.IsNaN(XMax) || double.IsNaN(YMax); } }
        public override void SetEmpty() { XMin = YMin = XMax = YMax = ZMin = ZMax = double.NaN; }
        internal override IEnumerable<Point> AllPoints()
        {
            if (IsEmpty) yield break;
            yield return new Point(XMin, YMin); yield return new Point(XMax, YMax);
        }
            internal void Include(double x, double y, double z)
        {
            if (double.IsNaN(x) || double.IsNaN(y)) return;
            if (IsEmpty) { XMin = XMax = x; YMin = YMax = y; }
            else { XMin = Math.Min(XMin, x); XMax = Math.Max(XMax, x); YMin = Math.Min(YMin, y); YMax = Math.Max(YMax, y); }
            if (!double.IsNaN(z)) { ZMin = double.IsNaN(ZMin) ? z : Math.Min(ZMin, z); ZMax = double.IsNaN(ZMax) ? z : Math.Max(ZMax, z); }
        }
        public double Width { get { return IsEmpty ? 0 : XMax - XMin; } set { XMax = XMin + value; } }
        public double Height { get { return IsEmpty ? 0 : YMax - YMin; } set { YMax = YMin + value; } }
        private Point Corner(double x, double y) { return new Point(x, y) { SpatialReference = SpatialReference }; }
        public IPoint LowerLeft { get { return Corner(XMin, YMin); } set { XMin = value.X; YMin = value.Y; } }
        public IPoint LowerRight { get { return Corner(XMax, YMin); } set { XMax = value.X; YMin = value.Y; } }
        public IPoint UpperLeft { get { return Corner(XMin, YMax); } set { XMin = value.X; YMax = value.Y; } }
        public IPoint UpperRight { get { return Corner(XMax, YMax); } set { XMax = value.X; YMax = value.Y; } }
        public void PutCoords(double XMin, double YMin, double XMax, double YMax)
        {
            this.XMin = Math.Min(XMin, XMax); this.XMax = Math.Max(XMin, XMax);
            this.YMin = Math.Min(YMin, YMax); this.YMax = Math.Max(YMin, YMax);
        }
        public void QueryCoords(out double XMin, out double YMin, out double XMax, out double YMax)
        {
            XMin = this.XMin; YMin = this.YMin; XMax = this.XMax; YMax = this.YMax;
        }
        public void Expand(double dx, double dy, bool asRatio)
        {
            if (IsEmpty) return;
            double cx = (XMin + XMax) / 2, cy = (YMin + YMax) / 2;
            double hw = asRatio ? Width * dx / 2 : Width / 2 + dx, hh = asRatio ? Height * dy / 2 : Height / 2 + dy;
            XMin = cx - hw; XMax = cx + hw; YMin = cy - hh; YMax = cy + hh;
        }
        public void Union(IEnvelope inEnvelope)
        {
            if (inEnvelope == null || inEnvelope.IsEmpty) return;
            Include(inEnvelope.XMin, inEnvelope.YMin, double.NaN);
            Include(inEnvelope.XMax, inEnvelope.YMax, double.NaN);
        }
        public void Intersect(IEnvelope inEnvelope)
        {
            if (IsEmpty) return;
            double x0 = Math.Max(XMin, inEnvelope.XMin), y0 = Math.Max(YMin, inEnvelope.YMin);
            double x1 = Math.Min(XMax, inEnvelope.XMax), y1 = Math.Min(YMax, inEnvelope.YMax);
            if (inEnvelope.IsEmpty || x0 > x1 || y0 > y1) SetEmpty(); else PutCoords(x0, y0, x1, y1);
        }
        public void CenterAt(IPoint p)
        {
            double w = Width, h = Height;
            XMin = p.X - w / 2; XMax = p.X + w / 2; YMin = p.Y - h / 2; YMax = p.Y + h / 2;
        }
        public void Offset(double X, double Y) { XMin += X; XMax += X; YMin += Y; YMax += Y; }
        public double Area { get { return Width * Height; } }
        public IPoint Centroid { get { return Corner((XMin + XMax) / 2, (YMin + YMax) / 2); } }
        public IPoint LabelPoint { get { return Centroid; } }
        public void QueryCentroid(IPoint outPoint) { outPoint.PutCoords((XMin + XMax) / 2, (YMin + YMax) / 2); }
        public void QueryLabelPoint(IPoint outPoint) { QueryCentroid(outPoint); }
        protected override GeometryBase CopyCore()
        {
            return new Envelope { XMin = XMin, YMin = YMin, XMax = XMax, YMax = YMax, ZMin = ZMin, ZMax = ZMax, MMin = MMin, MMax = MMax };
        }
        protected override void AssignFrom(GeometryBase copy)
        {
            if (copy is Envelope e) { XMin = e.XMin; YMin = e.YMin; XMax = e.XMax; YMax = e.YMax; ZMin = e.ZMin; ZMax = e.ZMax; }
            else { SetEmpty(); var env = copy.Envelope; if (!env.IsEmpty) PutCoords(env.XMin, env.YMin, env.XMax, env.YMax); }
        }
    }
}
