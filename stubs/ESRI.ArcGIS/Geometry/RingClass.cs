// Stand-in for the host's type ESRI.ArcGIS.Geometry.RingClass.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public class RingClass : Ring { }
}
