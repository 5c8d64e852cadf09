// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.RangeDomainClass.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public class RangeDomainClass : RangeDomain { }
}
