// Stand-in for the host's type ESRI.ArcGIS.Display.BasicRasterPicture.
namespace ESRI.ArcGIS.Display
{
    public class BasicRasterPicture : IRasterPicture
    {
        public object LoadPicture(string filename) { return System.Drawing.Image.FromFile(filename); }
    }
}
