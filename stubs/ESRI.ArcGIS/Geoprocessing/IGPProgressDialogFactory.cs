// Stand-in for the host's IGPProgressDialogFactory: makes the geoprocessing progress dialog (no member is called here).
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPProgressDialogFactory
    {
    }
}
