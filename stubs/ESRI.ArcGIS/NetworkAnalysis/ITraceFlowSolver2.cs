// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.ITraceFlowSolver2.
using System;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.NetworkAnalysis
{
    public interface ITraceFlowSolver2
    {
        void PutEdgeOrigins(int count, ref IEdgeFlag edgeOrigins);
        void PutJunctionOrigins(int count, ref IJunctionFlag junctionOrigins);
        void FindFlowElements(esriFlowMethod flowMethod, esriFlowElements flowElements, out IEnumNetEID junctionEIDs, out IEnumNetEID edgeEIDs);
        void FindFlowEndElements(esriFlowMethod flowMethod, esriFlowElements flowElements, out IEnumNetEID junctionEIDs, out IEnumNetEID edgeEIDs);
        void FindPath(esriFlowMethod flowMethod, esriShortestPathObjFn shortestPathObjFn, out IEnumNetEID junctionEIDs, out IEnumNetEID edgeEIDs, int count, ref double segmentCosts);
        void FindSource(esriFlowMethod flowMethod, esriShortestPathObjFn shortestPathObjFn, out IEnumNetEID junctionEIDs, out IEnumNetEID edgeEIDs, int count, ref double segmentCosts);
    }
}
