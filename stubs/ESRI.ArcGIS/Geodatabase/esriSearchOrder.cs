// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.esriSearchOrder.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriSearchOrder
    {
        esriSearchOrderSpatial = 0, esriSearchOrderAttribute = 1
    }
}
