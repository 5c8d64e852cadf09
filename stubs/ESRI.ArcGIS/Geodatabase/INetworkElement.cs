// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.INetworkElement.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface INetworkElement
    {
    }
}
