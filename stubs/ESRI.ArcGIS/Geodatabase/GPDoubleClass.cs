// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPDoubleClass: a double value.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPDoubleClass : IGPDouble
    {
    }
}
