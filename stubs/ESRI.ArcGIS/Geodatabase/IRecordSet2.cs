// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IRecordSet2.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IRecordSet2
    {
        ICursor Cursor(bool recycling);
        ITable Table { get; }
    }
}
