// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IEnumSchemaLockInfo.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IEnumSchemaLockInfo
    {
        void Reset();
    }
}
