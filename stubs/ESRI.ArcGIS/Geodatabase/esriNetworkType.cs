// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.esriNetworkType.
namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriNetworkType
    {
        esriNTStreetNetwork = 1,
        esriNTUtilityNetwork = 2
    }
}
