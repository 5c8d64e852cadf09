// Stands in for Steema TeeChart's image export of a chart: one exporter per format.
using System.Drawing.Imaging;

namespace Steema.TeeChart
{
    /// <summary>
    /// Builds one exporter per format for the chart; saving PDF or EPS throws in this stub, unlike
    /// TeeChart, which writes them.
    /// </summary>
    public class ImageExport
    {
        internal ImageExport(TChart c)
        {
            Bitmap = new ImageFormatExport(c, ImageFormat.Bmp, "bmp");
            GIF = new ImageFormatExport(c, ImageFormat.Gif, "gif");
            JPEG = new ImageFormatExport(c, ImageFormat.Jpeg, "jpeg");
            PNG = new ImageFormatExport(c, ImageFormat.Png, "png");
            TIFF = new ImageFormatExport(c, ImageFormat.Tiff, "tiff");
            SVG = new ImageFormatExport(c, null, "svg");
            PDF = new ImageFormatExport(c, null, "pdf");
            EPS = new ImageFormatExport(c, null, "eps");
        }
        public ImageFormatExport Bitmap { get; }
        public ImageFormatExport GIF { get; }
        public ImageFormatExport JPEG { get; }
        public ImageFormatExport PNG { get; }
        public ImageFormatExport TIFF { get; }
        public ImageFormatExport SVG { get; }
        public ImageFormatExport PDF { get; }
        public ImageFormatExport EPS { get; }
    }
}
