// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.FeatureClassNameClass.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public class FeatureClassNameClass : FeatureClassName { }
}
