// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.esriNetworkFeatureAncillaryRole.
namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriNetworkFeatureAncillaryRole
    {
        esriNFARNone = 0,
        esriNFARSource = 1,
        esriNFARSink = 2
    }
}
