// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IRasterDatasetEdit2: builds a raster's attribute table.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IRasterDatasetEdit2
    {
        void BuildAttributeTable();
    }
}
