// Stand-in for the host's type ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IProjectedCoordinateSystem : ISpatialReference
    {
        ILinearUnit CoordinateUnit { get; }
        IGeographicCoordinateSystem GeographicCoordinateSystem { get; }
    }
}
