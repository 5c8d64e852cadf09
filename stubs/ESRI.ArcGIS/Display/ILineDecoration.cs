// Stand-in for the host's type ESRI.ArcGIS.Display.ILineDecoration: the decoration elements of a line.
namespace ESRI.ArcGIS.Display
{
    public interface ILineDecoration
    {
        void AddElement(object element);
        int ElementCount { get; }
    }
}
