// Stand-in for the host's type ESRI.ArcGIS.esriSystem.NamesEnumeratorClass.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public class NamesEnumeratorClass : NamesEnumerator { }
}
