// Stand-in for the host's type ESRI.ArcGIS.Geometry.CircularArc: an arc kept as its vertices, one every 5 degrees.
using System;

namespace ESRI.ArcGIS.Geometry
{
    [System.Runtime.InteropServices.ProgId("esriGeometry.CircularArc")]
    public class CircularArc : CurveBase, ICircularArc, ISegment
    {
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryCircularArc; } }
        public void PutCoordsByAngle(IPoint cp, double fromAngle, double centralAngle, double arcRadius)
        {
            Pts.Clear();
            // Unlike ArcObjects, which keeps a true arc, this stub stores straight chords at most
            // 5 degrees apart, so Length comes out slightly short.
            int n = Math.Max(2, (int)Math.Ceiling(Math.Abs(centralAngle) / (Math.PI / 36)) + 1);
            for (int i = 0; i < n; i++)
            {
                double a = fromAngle + centralAngle * i / (n - 1);
                Pts.Add(new Point { X = cp.X + arcRadius * Math.Cos(a), Y = cp.Y + arcRadius * Math.Sin(a) });
            }
        }
    }
}
