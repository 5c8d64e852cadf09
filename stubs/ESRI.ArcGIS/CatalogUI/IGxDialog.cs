// Stand-in for the host's ESRI.ArcGIS.CatalogUI.IGxDialog: the catalog browse dialog.
namespace ESRI.ArcGIS.CatalogUI
{
    public interface IGxDialog
    {
        ESRI.ArcGIS.Catalog.IGxObjectFilter ObjectFilter { get; set; }
        string Title { get; set; }
        bool AllowMultiSelect { get; set; }
        bool DoModalOpen(int parentWindow, out ESRI.ArcGIS.Catalog.IEnumGxObject Selection);
    }
}
