// Stand-in for the host's type ESRI.ArcGIS.Display.IColorRamp.
namespace ESRI.ArcGIS.Display
{
    public interface IColorRamp
    {
        int Size { get; set; }
        string Name { get; set; }
        void CreateRamp(out bool ok);
        [System.Runtime.CompilerServices.IndexerName("Color")]
        IColor this[int index] { get; }
        IEnumColors Colors { get; }
    }
}
