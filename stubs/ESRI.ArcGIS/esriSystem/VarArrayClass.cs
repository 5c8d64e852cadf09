// Stand-in for the host's type ESRI.ArcGIS.esriSystem.VarArrayClass.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public class VarArrayClass : VarArray { }
}
