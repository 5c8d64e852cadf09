// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.PntClass.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public class PntClass : Pnt { }
}
