// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IDERasterCatalog: a raster catalog data element.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IDERasterCatalog : IDEGeoDataset
    {
    }
}
