// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPBooleanClass: a boolean value (COM class name).
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPBooleanClass : GPBoolean
    {
    }
}
