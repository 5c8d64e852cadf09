// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.INetTopologyEditGEN.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface INetTopologyEditGEN
    {
        void GetAdjacentEdges(int junctionEID, ref int[] edgeEIDs, ref bool[] isFromJunctions);
    }
}
