// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.TraceFlowSolver: keeps the network, origins and
// barriers it is given; tracing a geometric network is not available here, so the Find methods refuse.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.NetworkAnalysis
{
    public class TraceFlowSolver : INetSolver, ITraceFlowSolver, ITraceFlowSolverGEN, ITraceFlowSolver2, INetSolverWeights, INetSolverWeightsGEN
    {
        private readonly List<INetFlag> edgeOrigins = new List<INetFlag>();
        private readonly List<INetFlag> junctionOrigins = new List<INetFlag>();
        private readonly List<int> disabledClasses = new List<int>();

        public INetwork SourceNetwork { get; set; }
        public ISelectionSetBarriers SelectionSetBarriers { get; set; }
        public bool TraceIndeterminateFlow { get; set; }
        public void DisableElementClass(int userClassID) { if (!disabledClasses.Contains(userClassID)) disabledClasses.Add(userClassID); }

        public void PutEdgeOrigins(int count, ref IEdgeFlag edgeOrigins) { this.edgeOrigins.Clear(); this.edgeOrigins.Add(edgeOrigins); }
        public void PutJunctionOrigins(int count, ref IJunctionFlag junctionOrigins) { this.junctionOrigins.Clear(); this.junctionOrigins.Add(junctionOrigins); }
        public void PutEdgeOrigins(ref IEdgeFlag[] edgeOrigins) { this.edgeOrigins.Clear(); this.edgeOrigins.AddRange(edgeOrigins); }
        public void PutJunctionOrigins(ref IJunctionFlag[] junctionOrigins) { this.junctionOrigins.Clear(); this.junctionOrigins.AddRange(junctionOrigins); }

        /// <summary>
        /// ArcObjects' solver returns the junction and edge EIDs that the trace reaches; in this
        /// stub every Find method, FindPath and FindSource included, throws the COMException from
        /// NotAvailable, whatever origins, barriers and weights were set.
        /// </summary>
        public void FindFlowElements(esriFlowMethod flowMethod, esriFlowElements flowElements, out IEnumNetEID junctionEIDs, out IEnumNetEID edgeEIDs) { throw NotAvailable(); }
        public void FindFlowEndElements(esriFlowMethod flowMethod, esriFlowElements flowElements, out IEnumNetEID junctionEIDs, out IEnumNetEID edgeEIDs) { throw NotAvailable(); }
        public void FindPath(esriFlowMethod flowMethod, esriShortestPathObjFn shortestPathObjFn, out IEnumNetEID junctionEIDs, out IEnumNetEID edgeEIDs, int count, ref object segmentCosts) { throw NotAvailable(); }

        public void FindPath(esriFlowMethod flowMethod, esriShortestPathObjFn shortestPathObjFn, out IEnumNetEID junctionEIDs, out IEnumNetEID edgeEIDs, int count, ref double segmentCosts) { throw NotAvailable(); }
        public void FindSource(esriFlowMethod flowMethod, esriShortestPathObjFn shortestPathObjFn, out IEnumNetEID junctionEIDs, out IEnumNetEID edgeEIDs, int count, ref double segmentCosts) { throw NotAvailable(); }

        public INetWeight JunctionWeight { get; set; }
        public INetWeight FromToEdgeWeight { get; set; }
        public INetWeight ToFromEdgeWeight { get; set; }
        public INetWeight JunctionFilterWeight { get; set; }
        public INetWeight FromToEdgeFilterWeight { get; set; }
        public INetWeight ToFromEdgeFilterWeight { get; set; }
        /// <summary>
        /// Both SetFilterRanges overloads and SetFilterType have empty bodies in this stub, so the
        /// filter ranges and type are dropped; ArcObjects' solver applies them to the filter
        /// weights during a trace.
        /// </summary>
        public void SetFilterRanges(esriElementType elementType, int count, ref object lowRanges, ref object highRanges) { }
        public void SetFilterType(esriElementType elementType, esriWeightFilterType filterType, bool applyNotOperator) { }
        public void SetFilterRanges(esriElementType elementType, ref object lowRanges, ref object highRanges) { }

        private static Exception NotAvailable() { return new COMException("Tracing a geometric network is not available."); }
    }
}
