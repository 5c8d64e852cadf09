// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.ISchemaLock.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface ISchemaLock
    {
        void ChangeSchemaLock(esriSchemaLock schemaLock);
        void GetCurrentSchemaLocks(out IEnumSchemaLockInfo schemaLockInfo);
    }
}
