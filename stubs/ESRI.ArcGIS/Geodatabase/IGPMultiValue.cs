// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPMultiValue: a list of values.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPMultiValue : IGPValue
    {
    }
}
