// Stand-in for the host's type ESRI.ArcGIS.Geometry.LinearUnit.
using System;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>A unit of length: name and meters per unit.</summary>
    public class LinearUnit : ILinearUnit
    {
        public string Name { get; set; } = "Meter";
        public int FactoryCode { get; set; } = 9001;
        public double MetersPerUnit { get; set; } = 1.0;
        public double ConversionFactor { get { return MetersPerUnit; } }
    }
}
