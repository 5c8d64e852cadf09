// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.GeometryDefClass.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public class GeometryDefClass : GeometryDef { }
}
