// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPLongClass: an integer value.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPLongClass : IGPLong
    {
    }
}
