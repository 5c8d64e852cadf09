// Stand-in for the host's type ESRI.ArcGIS.DataSourcesRaster.IRasterStatistics.
using System;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.DataSourcesRaster
{
    public interface IRasterStatistics
    {
        double Minimum { get; }
        double Maximum { get; }
        double Mean { get; }
        double StandardDeviation { get; }
        double Median { get; }
        bool IsValid { get; }
        void Recalculate();
    }
}
