// Stand-in for the host's type ESRI.ArcGIS.Geometry.LineClass.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public class LineClass : Line { }
}
