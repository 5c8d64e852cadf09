// Stand-in for the host's type ESRI.ArcGIS.EditorExt.INetworkAnalysisExtResults.
using System;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.EditorExt
{
    public interface INetworkAnalysisExtResults
    {
        void CreateSelection(IEnumNetEID junctionEIDs, IEnumNetEID edgeEIDs);
    }
}
