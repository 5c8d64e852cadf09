// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.ITableSort.
using System;
using System.Runtime.CompilerServices;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface ITableSort
    {
        ITable Table { get; set; }
        IQueryFilter QueryFilter { get; set; }
        string Fields { get; set; }
        ICursor Rows { get; }
        [IndexerName("Ascending")]
        bool this[string field] { get; set; }
        void Sort(ITrackCancel trackCancel);
    }
}
