// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IDataStatistics.
using System;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IDataStatistics
    {
        string Field { get; set; }
        ICursor Cursor { get; set; }
        IStatisticsResults Statistics { get; }
        System.Collections.IEnumerator UniqueValues { get; }
        int UniqueValueCount { get; }
    }
}
