// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.ITraceFlowSolver.
using System;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.NetworkAnalysis
{
    public interface ITraceFlowSolver
    {
        bool TraceIndeterminateFlow { get; set; }
        void PutEdgeOrigins(int count, ref IEdgeFlag edgeOrigins);
        void PutJunctionOrigins(int count, ref IJunctionFlag junctionOrigins);
        void FindFlowElements(esriFlowMethod flowMethod, esriFlowElements flowElements, out IEnumNetEID junctionEIDs, out IEnumNetEID edgeEIDs);
        void FindFlowEndElements(esriFlowMethod flowMethod, esriFlowElements flowElements, out IEnumNetEID junctionEIDs, out IEnumNetEID edgeEIDs);
    }
}
