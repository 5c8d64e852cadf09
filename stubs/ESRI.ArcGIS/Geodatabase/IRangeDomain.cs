// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IRangeDomain.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IRangeDomain
    {
        object MinValue { get; set; }
        object MaxValue { get; set; }
    }
}
