// Stand-in for the host's ESRI.ArcGIS.DataSourcesRaster.RasterStorageDefClass: keeps the storage settings set on it.
namespace ESRI.ArcGIS.DataSourcesRaster
{
    public class RasterStorageDefClass : ESRI.ArcGIS.Geodatabase.IRasterStorageDef
    {
        public int CompressionQuality { get; set; }
        public ESRI.ArcGIS.Geodatabase.esriRasterCompressionType CompressionType { get; set; }
        public ESRI.ArcGIS.Geodatabase.rstResamplingTypes PyramidResampleType { get; set; }
        public int PyramidLevel { get; set; }
    }
}
