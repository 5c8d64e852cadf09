// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.esriShortestPathObjFn.
namespace ESRI.ArcGIS.NetworkAnalysis
{
    public enum esriShortestPathObjFn
    {
        esriSPObjFnMinSum = 0,
        esriSPObjFnMinMax = 1
    }
}
