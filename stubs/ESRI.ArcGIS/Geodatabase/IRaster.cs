// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IRaster: a raster read from a raster dataset.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IRaster
    {
        ESRI.ArcGIS.Geometry.IEnvelope Extent { get; }
        ESRI.ArcGIS.Geometry.ISpatialReference SpatialReference { get; }
        IRasterCursor CreateCursor();
        IRasterCursor CreateCursorEx(IPnt pixelBlockSize);
        IPixelBlock CreatePixelBlock(IPnt size);
        void Read(IPnt tlc, IPixelBlock block);
        rstResamplingTypes ResampleMethod { get; set; }
    }
}
