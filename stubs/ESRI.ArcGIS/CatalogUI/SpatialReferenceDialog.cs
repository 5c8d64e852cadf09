// Stand-in for the host's ESRI.ArcGIS.CatalogUI.SpatialReferenceDialog: the spatial reference dialog (nothing is picked here).
namespace ESRI.ArcGIS.CatalogUI
{
    public class SpatialReferenceDialog : ISpatialReferenceDialog3
    {
        /// <summary>No dialog here: the spatial reference comes back unchanged.</summary>
        public ESRI.ArcGIS.Geometry.ISpatialReference DoModalEdit3(ESRI.ArcGIS.Geometry.ISpatialReference spatialReference, bool isHorizontalOnly, int hWnd) { return spatialReference; }
    }
}
