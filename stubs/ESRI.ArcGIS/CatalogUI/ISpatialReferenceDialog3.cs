// Stand-in for the host's ESRI.ArcGIS.CatalogUI.ISpatialReferenceDialog3: the spatial reference dialog.
namespace ESRI.ArcGIS.CatalogUI
{
    public interface ISpatialReferenceDialog3
    {
        ESRI.ArcGIS.Geometry.ISpatialReference DoModalEdit3(ESRI.ArcGIS.Geometry.ISpatialReference spatialReference, bool isHorizontalOnly, int hWnd);
    }
}
