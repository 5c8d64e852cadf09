// Stand-in for the host's type ESRI.ArcGIS.Geometry.PointClass.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public class PointClass : Point { }
}
