// Stand-in for the host's ESRI.ArcGIS.Carto.IRasterLayer: a layer over a raster.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Carto
{
    public interface IRasterLayer : ILayer
    {
        void CreateFromRaster(IRaster raster);
        void CreateFromDataset(IRasterDataset rasterDataset);
        void CreateFromFilePath(string filePath);
        IRaster Raster { get; }
        string FilePath { get; }
        object Renderer { get; set; }
    }
}
