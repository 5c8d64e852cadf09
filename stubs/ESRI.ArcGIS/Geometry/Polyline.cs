// Stand-in for the host's type ESRI.ArcGIS.Geometry.Polyline.
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>A line of one or more paths.</summary>
    [ProgId("esriGeometry.Polyline")]
    public class Polyline : PolycurveBase, IPolyline
    {
        internal override CurveBase NewPart() { return new Path(); }
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryPolyline; } }
        public override esriGeometryDimension Dimension { get { return esriGeometryDimension.esriGeometry1Dimension; } }
        /// <summary>
        /// Only drops parts under two points; ArcObjects also drops zero-length segments.
        /// </summary>
        public void SimplifyNetwork() { Parts.RemoveAll(p => p.Pts.Count < 2); }
        public override void Simplify() { SimplifyNetwork(); base.Simplify(); }
    }
}
