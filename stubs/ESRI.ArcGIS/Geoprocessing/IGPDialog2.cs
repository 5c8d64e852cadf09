// Stand-in for the host's IGPDialog2: the geoprocessing tool dialog (no member is called here).
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPDialog2
    {
    }
}
