// Stand-in for the host's type ESRI.ArcGIS.EditorExt.INetworkAnalysisExtWeightFilter.
using System;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.EditorExt
{
    public interface INetworkAnalysisExtWeightFilter
    {
        string JunctionWeightFilterName { get; set; }
        string FromToEdgeWeightFilterName { get; set; }
        string ToFromEdgeWeightFilterName { get; set; }
        int FilterRangeCount(esriElementType elementType);
        void GetFilterRange(esriElementType elementType, int index, out object low, out object high);
        void GetFilterType(esriElementType elementType, out esriWeightFilterType filterType, out bool applyNotOperator);
    }
}
