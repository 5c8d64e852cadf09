// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPDate: a date value.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPDate : IGPValue
    {
        System.DateTime Value { get; set; }
    }
}
