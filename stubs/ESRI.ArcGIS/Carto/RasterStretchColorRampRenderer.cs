// Stand-in for the host's type ESRI.ArcGIS.Carto.RasterStretchColorRampRenderer (nothing is drawn).
namespace ESRI.ArcGIS.Carto
{
    [System.Runtime.InteropServices.ProgId("esriCarto.RasterStretchColorRampRenderer")]
    public class RasterStretchColorRampRenderer : IRasterStretchColorRampRenderer, IRasterRenderer
    {
        public void ResetLabels() { }
        public void Update() { }
    }
}
