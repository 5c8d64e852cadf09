// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.esriFlowElements.
namespace ESRI.ArcGIS.NetworkAnalysis
{
    public enum esriFlowElements
    {
        esriFEJunctions = 0,
        esriFEEdges = 1,
        esriFEJunctionsAndEdges = 2
    }
}
