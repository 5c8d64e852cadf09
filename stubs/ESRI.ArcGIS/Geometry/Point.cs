// Stand-in for the host's type ESRI.ArcGIS.Geometry.Point.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>A point: X, Y, Z, M and ID. A new point is empty (NaN) until its coordinates are put.</summary>
    [ProgId("esriGeometry.Point")]
    [System.Runtime.InteropServices.Guid("00A5CB41-52DA-11D0-A8F2-00608C85EDE5")]
    public class Point : GeometryBase, IPoint, IZ
    {
        public Point() { }
        internal Point(double x, double y) { X = x; Y = y; }
        public double X { get; set; } = double.NaN;
        public double Y { get; set; } = double.NaN;
        public double Z { get; set; } = double.NaN;
        public double M { get; set; } = double.NaN;
        public int ID { get; set; }
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryPoint; } }
        public override esriGeometryDimension Dimension { get { return esriGeometryDimension.esriGeometry0Dimension; } }
        public override bool IsEmpty { get { return double.IsNaN(X) || double.IsNaN(Y); } }
        internal override IEnumerable<Point> AllPoints() { if (!IsEmpty) yield return this; }
        public override void SetEmpty() { X = Y = Z = M = double.NaN; }
        public void PutCoords(double X, double Y) { this.X = X; this.Y = Y; }
        public void QueryCoords(out double X, out double Y) { X = this.X; Y = this.Y; }
        public int Compare(IPoint otherPoint)
        {
            int c = X.CompareTo(otherPoint.X);
            return c != 0 ? c : Y.CompareTo(otherPoint.Y);
        }
        public void SetConstantZ(double zLevel) { Z = zLevel; }
        public void CalculateNonSimpleZs() { }
        internal Point Copy() { return new Point { X = X, Y = Y, Z = Z, M = M, ID = ID, SpatialReference = SpatialReference, ZAware = ZAware, MAware = MAware }; }
        protected override GeometryBase CopyCore() { return Copy(); }
        protected override void AssignFrom(GeometryBase copy)
        {
            var p = (Point)copy; X = p.X; Y = p.Y; Z = p.Z; M = p.M; ID = p.ID;
        }
        /// <summary>
        /// Gives the coordinates here; on the ArcObjects COM class, ToString gives only the type
        /// name.
        /// </summary>
        public override string ToString() { return "Point(" + X + " " + Y + ")"; }
    }
}
