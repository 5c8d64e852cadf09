// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.INetSolverWeightsGEN.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.NetworkAnalysis
{
    public interface INetSolverWeightsGEN
    {
        INetWeight FromToEdgeFilterWeight { get; set; }
        INetWeight ToFromEdgeFilterWeight { get; set; }
        void SetFilterType(esriElementType elementType, esriWeightFilterType filterType, bool applyNotOperator);
        void SetFilterRanges(esriElementType elementType, ref object lowRanges, ref object highRanges);
    }
}
