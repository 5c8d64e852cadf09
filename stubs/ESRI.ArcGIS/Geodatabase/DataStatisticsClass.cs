// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.DataStatisticsClass.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public class DataStatisticsClass : DataStatistics { }
}
