// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.ICursor.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface ICursor
    {
        IFields Fields { get; }
        int FindField(string name);
        IRow NextRow();
        object InsertRow(IRowBuffer buffer);
        void UpdateRow(IRow row);
        void DeleteRow();
        void Flush();
    }
}
