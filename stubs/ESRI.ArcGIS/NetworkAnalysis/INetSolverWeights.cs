// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.INetSolverWeights.
using System;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.NetworkAnalysis
{
    public interface INetSolverWeights
    {
        INetWeight JunctionWeight { get; set; }
        INetWeight FromToEdgeWeight { get; set; }
        INetWeight ToFromEdgeWeight { get; set; }
        INetWeight JunctionFilterWeight { get; set; }
        INetWeight FromToEdgeFilterWeight { get; set; }
        INetWeight ToFromEdgeFilterWeight { get; set; }
        void SetFilterRanges(esriElementType elementType, int count, ref object lowRanges, ref object highRanges);
        void SetFilterType(esriElementType elementType, esriWeightFilterType filterType, bool applyNotOperator);
    }
}
