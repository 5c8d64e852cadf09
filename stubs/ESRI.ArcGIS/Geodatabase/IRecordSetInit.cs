// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IRecordSetInit.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IRecordSetInit
    {
        void SetSourceTable(ITable table, IQueryFilter queryFilter);
    }
}
