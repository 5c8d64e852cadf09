// Stand-in for the host's type ESRI.ArcGIS.EditorExt.INetworkAnalysisExtWeights.
using System;

namespace ESRI.ArcGIS.EditorExt
{
    public interface INetworkAnalysisExtWeights
    {
        string JunctionWeightName { get; set; }
        string FromToEdgeWeightName { get; set; }
        string ToFromEdgeWeightName { get; set; }
    }
}
