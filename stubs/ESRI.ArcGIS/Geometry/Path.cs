// Stand-in for the host's type ESRI.ArcGIS.Geometry.Path.
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>A connected sequence of points: one part of a polyline.</summary>
    [ProgId("esriGeometry.Path")]
    public class Path : CurveBase, IPath
    {
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryPath; } }
    }
}
