// Stand-in for the host's type ESRI.ArcGIS.Geometry.MultipointClass.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public class MultipointClass : Multipoint { }
}
