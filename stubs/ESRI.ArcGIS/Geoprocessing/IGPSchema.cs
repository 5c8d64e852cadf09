// Stand-in for the host's IGPSchema: the schema a derived output takes (no member is called here).
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPSchema
    {
    }
}
