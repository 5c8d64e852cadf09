// Stand-in for the host's type ESRI.ArcGIS.Display.ILineProperties: the decoration of a line symbol.
namespace ESRI.ArcGIS.Display
{
    public interface ILineProperties
    {
        ILineDecoration LineDecoration { get; set; }
    }
}
