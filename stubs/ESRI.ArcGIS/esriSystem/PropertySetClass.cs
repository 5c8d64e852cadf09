// Stand-in for the host's type ESRI.ArcGIS.esriSystem.PropertySetClass.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public class PropertySetClass : PropertySet { }
}
