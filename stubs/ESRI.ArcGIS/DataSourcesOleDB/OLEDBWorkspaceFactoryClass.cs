// Stand-in for the host's type ESRI.ArcGIS.DataSourcesOleDB.OLEDBWorkspaceFactoryClass.
namespace ESRI.ArcGIS.DataSourcesOleDB
{
    public class OLEDBWorkspaceFactoryClass : OLEDBWorkspaceFactory { }
}
