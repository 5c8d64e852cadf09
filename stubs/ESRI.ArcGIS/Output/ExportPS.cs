// Stand-in for the host's type ESRI.ArcGIS.Output.ExportPS.
using System.Drawing.Imaging;

namespace ESRI.ArcGIS.Output
{
    /// <summary>
    /// Writes only an empty page with a bounding box, not the drawn map.
    /// </summary>
    public class ExportPS : ExportBase
    {
        protected override void Write(string path, int width, int height) { WriteText(path, "%!PS-Adobe-3.0\n%%BoundingBox: 0 0 " + Points(width) + " " + Points(height) + "\nshowpage\n%%EOF\n"); }
    }
}
