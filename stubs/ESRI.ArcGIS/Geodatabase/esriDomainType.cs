// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.esriDomainType.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriDomainType
    {
        esriDTRange = 1, esriDTCodedValue = 2, esriDTString = 3
    }
}
