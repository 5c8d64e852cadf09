// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPExtent: an extent value.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPExtent : IGPValue
    {
    }
}
