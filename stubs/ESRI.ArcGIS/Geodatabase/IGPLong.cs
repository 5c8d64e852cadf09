// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPLong: an integer value.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPLong : IGPValue
    {
        int Value { get; set; }
    }
}
