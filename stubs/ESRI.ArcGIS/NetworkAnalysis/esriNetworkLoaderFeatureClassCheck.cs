// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.esriNetworkLoaderFeatureClassCheck.
namespace ESRI.ArcGIS.NetworkAnalysis
{
    public enum esriNetworkLoaderFeatureClassCheck
    {
        esriNLFCCValid = 0,
        esriNLFCCInAnotherNetwork = 7
    }
}
