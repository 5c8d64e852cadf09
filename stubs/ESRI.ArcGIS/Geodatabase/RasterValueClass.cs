// Stand-in for the host's ESRI.ArcGIS.Geodatabase.RasterValueClass: a raster dataset with its storage settings.
namespace ESRI.ArcGIS.Geodatabase
{
    public class RasterValueClass : IRasterValue
    {
        public IRasterDataset RasterDataset { get; set; }
        public IRasterStorageDef RasterStorageDef { get; set; }
    }
}
