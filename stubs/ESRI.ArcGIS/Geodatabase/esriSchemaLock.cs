// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.esriSchemaLock.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriSchemaLock
    {
        esriSharedSchemaLock = 1, esriExclusiveSchemaLock = 2
    }
}
