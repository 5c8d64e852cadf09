// Stand-in for the host's type ESRI.ArcGIS.Display.MultiPartColorRampClass.
namespace ESRI.ArcGIS.Display
{
    public class MultiPartColorRampClass : MultiPartColorRamp { }
}
