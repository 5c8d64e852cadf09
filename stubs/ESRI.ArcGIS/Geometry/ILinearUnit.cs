// Stand-in for the host's type ESRI.ArcGIS.Geometry.ILinearUnit.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface ILinearUnit : IUnit
    {
        double MetersPerUnit { get; }
        double ConversionFactor { get; }
    }
}
