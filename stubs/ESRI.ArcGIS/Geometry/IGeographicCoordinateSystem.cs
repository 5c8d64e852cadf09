// Stand-in for the host's type ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IGeographicCoordinateSystem : ISpatialReference
    {
        IAngularUnit CoordinateUnit { get; }
        IDatum Datum { get; }
    }
}
