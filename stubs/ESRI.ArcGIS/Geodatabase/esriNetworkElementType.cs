// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.esriNetworkElementType.
namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriNetworkElementType
    {
        esriNETJunction = 1,
        esriNETEdge = 2,
        esriNETTurn = 3
    }
}
