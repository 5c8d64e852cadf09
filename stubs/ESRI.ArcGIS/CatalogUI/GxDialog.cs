// Stand-in for the host's ESRI.ArcGIS.CatalogUI.GxDialog: the catalog browse dialog (nothing is picked here).
namespace ESRI.ArcGIS.CatalogUI
{
    public class GxDialog : IGxDialog
    {
    }
}
