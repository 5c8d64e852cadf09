// Stand-in for the host's type ESRI.ArcGIS.Geometry.UnknownCoordinateSystemClass.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public class UnknownCoordinateSystemClass : UnknownCoordinateSystem { }
}
