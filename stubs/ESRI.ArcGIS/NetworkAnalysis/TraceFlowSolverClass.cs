// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.TraceFlowSolverClass.
namespace ESRI.ArcGIS.NetworkAnalysis
{
    public class TraceFlowSolverClass : TraceFlowSolver { }
}
