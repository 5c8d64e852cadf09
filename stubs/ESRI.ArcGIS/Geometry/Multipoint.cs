// Stand-in for the host's type ESRI.ArcGIS.Geometry.Multipoint.
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>A set of points.</summary>
    [ProgId("esriGeometry.Multipoint")]
    public class Multipoint : PointListGeometry, IMultipoint
    {
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryMultipoint; } }
        public override esriGeometryDimension Dimension { get { return esriGeometryDimension.esriGeometry0Dimension; } }
    }
}
