// Stand-in for the host's ESRI.ArcGIS.CatalogUI.IGxDialog: the catalog browse dialog.
namespace ESRI.ArcGIS.CatalogUI
{
    public interface IGxDialog
    {
    }
}
