// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPBoolean: a boolean value.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPBoolean : IGPValue
    {
        bool Value { get; set; }
    }
}
