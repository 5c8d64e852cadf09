// Stand-in for the host's type ESRI.ArcGIS.Carto.IRasterStretchColorRampRenderer.
namespace ESRI.ArcGIS.Carto
{
    public interface IRasterStretchColorRampRenderer
    {
        void ResetLabels();
        int BandIndex { get; set; }
        ESRI.ArcGIS.Display.IColorRamp ColorRamp { get; set; }
    }
}
