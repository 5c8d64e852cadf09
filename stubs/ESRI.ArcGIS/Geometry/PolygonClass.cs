// Stand-in for the host's type ESRI.ArcGIS.Geometry.PolygonClass.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public class PolygonClass : Polygon { }
}
