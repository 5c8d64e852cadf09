// Stand-in for the host's type ESRI.ArcGIS.Output.ExportTIFF.
using System.Drawing.Imaging;

namespace ESRI.ArcGIS.Output
{
    public class ExportTIFF : ExportBase
    {
        protected override void Write(string path, int width, int height) { WriteImage(path, width, height, ImageFormat.Tiff); }
    }
}
