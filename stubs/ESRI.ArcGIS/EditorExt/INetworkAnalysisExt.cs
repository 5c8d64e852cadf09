// Stand-in for the host's type ESRI.ArcGIS.EditorExt.INetworkAnalysisExt.
using System;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.EditorExt
{
    /// <summary>
    /// This stub has no Network(index) member, which the host's interface has.
    /// </summary>
    public interface INetworkAnalysisExt
    {
        IGeometricNetwork CurrentNetwork { get; set; }
        int NetworkCount { get; }
        void AddNetwork(IGeometricNetwork network);
        int FeatureLayerCount { get; }
        IFeatureLayer FeatureLayer(int index);
    }
}
