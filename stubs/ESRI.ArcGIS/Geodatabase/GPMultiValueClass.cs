// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPMultiValueClass: a list of values.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPMultiValueClass : IGPMultiValue
    {
    }
}
