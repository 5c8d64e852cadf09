// Stand-in for the host's type ESRI.ArcGIS.esriSystem.IStatisticsResults.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public interface IStatisticsResults
    {
        int Count { get; }
        double Sum { get; }
        double Minimum { get; }
        double Maximum { get; }
        double Mean { get; }
        double StandardDeviation { get; }
    }
}
