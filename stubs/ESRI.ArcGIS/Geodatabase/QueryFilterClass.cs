// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.QueryFilterClass.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public class QueryFilterClass : QueryFilter { }
}
