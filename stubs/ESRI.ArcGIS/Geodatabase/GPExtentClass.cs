// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPExtentClass: an extent value.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPExtentClass : IGPExtent
    {
    }
}
