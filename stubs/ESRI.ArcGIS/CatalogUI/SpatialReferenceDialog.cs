// Stand-in for the host's ESRI.ArcGIS.CatalogUI.SpatialReferenceDialog: the spatial reference dialog (nothing is picked here).
namespace ESRI.ArcGIS.CatalogUI
{
    public class SpatialReferenceDialog : ISpatialReferenceDialog3
    {
    }
}
