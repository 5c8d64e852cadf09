// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPBoolean: a boolean value.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPBoolean : IGPBoolean
    {
    }
}
