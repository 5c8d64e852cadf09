// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.esriSplitPolicyType.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriSplitPolicyType
    {
        esriSPTGeometryRatio = 1, esriSPTDuplicate = 2, esriSPTDefaultValue = 3
    }
}
