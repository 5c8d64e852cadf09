// Stand-in for the host's type ESRI.ArcGIS.Geometry.Spheroid.
using System;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>A spheroid: its semi-major axis in meters and its flattening.</summary>
    public class Spheroid : ISpheroid
    {
        public double SemiMajorAxis { get; set; }
        public double Flattening { get; set; }
    }
}
