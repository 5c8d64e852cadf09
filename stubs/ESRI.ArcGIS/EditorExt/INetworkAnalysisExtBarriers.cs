// Stand-in for the host's type ESRI.ArcGIS.EditorExt.INetworkAnalysisExtBarriers.
using System;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.EditorExt
{
    public interface INetworkAnalysisExtBarriers
    {
        bool GetDisabledLayer(IFeatureLayer featureLayer);
    }
}
