// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPMultiValue: a list of values.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPMultiValue : GPMultiValueClass
    {
    }
}
