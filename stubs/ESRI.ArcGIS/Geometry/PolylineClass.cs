// Stand-in for the host's type ESRI.ArcGIS.Geometry.PolylineClass.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public class PolylineClass : Polyline { }
}
