// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IDERasterDataset: a raster data element.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IDERasterDataset : IDEGeoDataset
    {
    }
}
