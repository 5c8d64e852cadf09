// Stand-in for the host's type ESRI.ArcGIS.esriSystem.ArrayClass.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public class ArrayClass : Array { }
}
