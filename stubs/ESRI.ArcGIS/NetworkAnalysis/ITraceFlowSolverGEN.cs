// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.ITraceFlowSolverGEN.
using System;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.NetworkAnalysis
{
    public interface ITraceFlowSolverGEN
    {
        void PutEdgeOrigins(ref IEdgeFlag[] edgeOrigins);
        void PutJunctionOrigins(ref IJunctionFlag[] junctionOrigins);
        void FindPath(esriFlowMethod flowMethod, esriShortestPathObjFn shortestPathObjFn, out IEnumNetEID junctionEIDs, out IEnumNetEID edgeEIDs, int count, ref object segmentCosts);
    }
}
