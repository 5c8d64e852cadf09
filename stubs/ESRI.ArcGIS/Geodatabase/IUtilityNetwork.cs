// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IUtilityNetwork.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IUtilityNetwork : INetwork
    {
        esriFlowDirection GetFlowDirection(int edgeEID);
        void SetFlowDirection(int edgeEID, esriFlowDirection flowDirection);
        object CreateNetBrowser(esriElementType elementType);
    }
}
