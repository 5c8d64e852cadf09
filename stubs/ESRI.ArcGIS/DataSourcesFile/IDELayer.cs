// Stand-in for the host's ESRI.ArcGIS.DataSourcesFile.IDELayer: a layer file data element.
namespace ESRI.ArcGIS.DataSourcesFile
{
    public interface IDELayer
    {
    }
}
