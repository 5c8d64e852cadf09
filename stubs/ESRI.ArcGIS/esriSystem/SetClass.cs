// Stand-in for the host's type ESRI.ArcGIS.esriSystem.SetClass.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public class SetClass : Set { }
}
