// Stand-in for the host's type ESRI.ArcGIS.Geoprocessing.ToolboxWorkspaceFactory: opens a folder like the shapefile
// factory; toolbox files are not read here, so the workspace it opens holds no toolboxes (it is no IToolboxWorkspace).
namespace ESRI.ArcGIS.Geoprocessing
{
    public class ToolboxWorkspaceFactory : ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory { }
}
