// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IRasterValue: a raster dataset with its storage settings, as a geoprocessing value.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IRasterValue
    {
        IRasterDataset RasterDataset { get; set; }
        IRasterStorageDef RasterStorageDef { get; set; }
    }
}
