// Stands in for Steema TeeChart's export of a chart in one image format: its size and Save(file).
using System;
using System.Drawing.Imaging;
using System.IO;

namespace Steema.TeeChart
{
    public class ImageFormatExport
    {
        private readonly TChart chart;
        private readonly ImageFormat format;
        private readonly string kind;
        internal ImageFormatExport(TChart chart, ImageFormat format, string kind) { this.chart = chart; this.format = format; this.kind = kind; }
        public int Width { get; set; }
        public int Height { get; set; }

        public void Save(string fileName)
        {
            int w = Width > 0 ? Width : Math.Max(chart.Width, 1);
            int h = Height > 0 ? Height : Math.Max(chart.Height, 1);
            if (kind == "svg") { File.WriteAllText(fileName, chart.ToSvg(w, h)); return; }
            if (format == null) throw new NotSupportedException(kind.ToUpperInvariant() + " export is not available in this replacement.");
            // GDI+ takes the path as it is: a path joined with backslashes gets the separators of this system first.
            using (var bmp = chart.Render(w, h)) bmp.Save(fileName.Replace('\\', Path.DirectorySeparatorChar), format);
        }
    }
}
