// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IRow.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IRow : IRowBuffer
    {
        bool HasOID { get; }
        int OID { get; }
        ITable Table { get; }
        void Store();
        void Delete();
    }
}
