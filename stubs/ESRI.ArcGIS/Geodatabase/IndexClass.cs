// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IndexClass.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public class IndexClass : Index { }
}
