// Stand-in part shared by the host's export classes (ExportPDF, ExportPNG, ...): no drawing; FinishExporting
// writes a blank file of the exporter's kind, sized from PixelBounds and Resolution.
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Text;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Output
{
    public abstract class ExportBase : IExport
    {
        private bool exporting;
        public string ExportFileName { get; set; }
        public double Resolution { get; set; } = 96;
        public IEnvelope PixelBounds { get; set; }

        public int StartExporting()
        {
            if (string.IsNullOrEmpty(ExportFileName)) throw new InvalidOperationException("ExportFileName is not set");
            exporting = true;
            return 1;
        }

        public void FinishExporting()
        {
            if (!exporting) return;
            exporting = false;
            int w = PixelBounds == null ? 1 : Math.Max(1, (int)Math.Round(PixelBounds.XMax - PixelBounds.XMin));
            int h = PixelBounds == null ? 1 : Math.Max(1, (int)Math.Round(PixelBounds.YMax - PixelBounds.YMin));
            Write(ExportFileName, w, h);
        }

        public void Cleanup() { exporting = false; }

        protected abstract void Write(string path, int width, int height);

        /// <summary>A blank white picture of width x height pixels in the given image format.</summary>
        protected void WriteImage(string path, int width, int height, ImageFormat format)
        {
            using (var bmp = new Bitmap(width, height))
            {
                using (var g = Graphics.FromImage(bmp)) g.Clear(Color.White);
                bmp.SetResolution((float)Resolution, (float)Resolution);
                bmp.Save(path, format);
            }
        }

        /// <summary>The page size in points (1/72 inch).</summary>
        protected string Points(int pixels) { return Math.Round(pixels * 72.0 / Resolution).ToString(System.Globalization.CultureInfo.InvariantCulture); }

        protected static void WriteText(string path, string text) { File.WriteAllText(path, text, Encoding.ASCII); }
    }
}
