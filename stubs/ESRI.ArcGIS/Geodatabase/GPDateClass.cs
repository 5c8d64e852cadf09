// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPDateClass: a date value.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPDateClass : IGPDate
    {
    }
}
