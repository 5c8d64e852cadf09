// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.esriSelectionType.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriSelectionType
    {
        esriSelectionTypeIDSet = 0, esriSelectionTypeSnapshot = 1, esriSelectionTypeHybrid = 2
    }
}
