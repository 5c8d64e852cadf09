// Stand-in for the host's type ESRI.ArcGIS.Geometry.AngularUnit.
using System;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>A unit of angle: name and radians per unit.</summary>
    public class AngularUnit : IAngularUnit
    {
        public string Name { get; set; } = "Degree";
        public int FactoryCode { get; set; } = 9102;
        public double RadiansPerUnit { get; set; } = Math.PI / 180;
        public double ConversionFactor { get { return RadiansPerUnit; } }
    }
}
