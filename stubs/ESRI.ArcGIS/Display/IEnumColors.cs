// Stand-in for the host's type ESRI.ArcGIS.Display.IEnumColors.
namespace ESRI.ArcGIS.Display
{
    public interface IEnumColors
    {
        IColor Next();
        void Reset();
    }
}
