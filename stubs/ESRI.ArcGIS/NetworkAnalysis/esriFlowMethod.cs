// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.esriFlowMethod.
namespace ESRI.ArcGIS.NetworkAnalysis
{
    public enum esriFlowMethod
    {
        esriFMConnected = 0,
        esriFMDownstream = 1,
        esriFMUpstream = 2
    }
}
