// Stand-in for the host's ESRI.ArcGIS.CatalogUI.GxDialog: the catalog browse dialog (nothing is picked here).
namespace ESRI.ArcGIS.CatalogUI
{
    public class GxDialog : IGxDialog
    {
        public ESRI.ArcGIS.Catalog.IGxObjectFilter ObjectFilter { get; set; }
        public string Title { get; set; }
        public bool AllowMultiSelect { get; set; }
        /// <summary>No dialog here: nothing is picked (false, empty selection).</summary>
        public bool DoModalOpen(int parentWindow, out ESRI.ArcGIS.Catalog.IEnumGxObject Selection) { Selection = null; return false; }
    }
}
