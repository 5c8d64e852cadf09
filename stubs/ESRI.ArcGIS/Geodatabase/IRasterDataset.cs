// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IRasterDataset: a raster dataset (an ESRI ASCII grid here).
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IRasterDataset
    {
        IRaster CreateDefaultRaster();
        string CompleteName { get; }
        string Format { get; }
        bool CanCopy();
    }
}
