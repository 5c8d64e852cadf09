// Stand-in for the host's type ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem2.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IGeographicCoordinateSystem2 : IGeographicCoordinateSystem
    {
    }
}
