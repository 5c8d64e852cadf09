// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPDouble: a double value.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPDouble : IGPValue
    {
        double Value { get; set; }
    }
}
