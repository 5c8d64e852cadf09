// Stand-in for the host's type ESRI.ArcGIS.Geometry.PathClass.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public class PathClass : Path { }
}
