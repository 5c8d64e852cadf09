// Stand-in for the host's type ESRI.ArcGIS.Display.IRasterPicture.
namespace ESRI.ArcGIS.Display
{
    public interface IRasterPicture
    {
        /// <summary>The picture in a file (the host returns an OLE picture; here a System.Drawing.Image).</summary>
        object LoadPicture(string filename);
    }
}
