// Stand-in for the host's type ESRI.ArcGIS.Geometry.GeographicCoordinateSystemClass.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public class GeographicCoordinateSystemClass : GeographicCoordinateSystem { }
}
