// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.INetTopology.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface INetTopology
    {
        int GetAdjacentEdgeCount(int junctionEID);
        void GetAdjacentEdges(int junctionEID, out int count, ref int edgeEIDs, ref bool isFromJunctions);
        void GetFromToJunctionEIDs(int edgeEID, out int fromJunctionEID, out int toJunctionEID);
    }
}
