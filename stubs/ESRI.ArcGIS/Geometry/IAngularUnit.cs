// Stand-in for the host's type ESRI.ArcGIS.Geometry.IAngularUnit.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IAngularUnit : IUnit
    {
        double RadiansPerUnit { get; }
        double ConversionFactor { get; }
    }
}
