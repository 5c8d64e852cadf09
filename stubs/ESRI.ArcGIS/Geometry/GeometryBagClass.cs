// Stand-in for the host's type ESRI.ArcGIS.Geometry.GeometryBagClass.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public class GeometryBagClass : GeometryBag { }
}
