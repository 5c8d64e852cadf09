// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.esriMergePolicyType.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriMergePolicyType
    {
        esriMPTSumValues = 1, esriMPTAreaWeighted = 2, esriMPTDefaultValue = 3
    }
}
