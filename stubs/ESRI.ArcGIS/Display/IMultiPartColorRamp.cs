// Stand-in for the host's type ESRI.ArcGIS.Display.IMultiPartColorRamp.
namespace ESRI.ArcGIS.Display
{
    public interface IMultiPartColorRamp : IColorRamp
    {
        int NumberOfRamps { get; }
    }
}
