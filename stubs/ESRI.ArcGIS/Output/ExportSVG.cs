// Stand-in for the host's type ESRI.ArcGIS.Output.ExportSVG.
using System.Drawing.Imaging;

namespace ESRI.ArcGIS.Output
{
    /// <summary>
    /// Writes only an empty svg element sized in pixels, with nothing drawn in it.
    /// </summary>
    public class ExportSVG : ExportBase
    {
        protected override void Write(string path, int width, int height) { WriteText(path, "<svg xmlns=\"http://www.w3.org/2000/svg\" width=\"" + width + "\" height=\"" + height + "\"/>\n"); }
    }
}
