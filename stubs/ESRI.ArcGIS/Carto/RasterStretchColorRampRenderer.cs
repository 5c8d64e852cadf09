// Stand-in for the host's type ESRI.ArcGIS.Carto.RasterStretchColorRampRenderer (nothing is drawn).
namespace ESRI.ArcGIS.Carto
{
    /// <summary>
    /// Update and ResetLabels do nothing here, unlike ArcObjects, where Update applies the
    /// renderer's settings.
    /// </summary>
    [System.Runtime.InteropServices.ProgId("esriCarto.RasterStretchColorRampRenderer")]
    public class RasterStretchColorRampRenderer : IRasterStretchColorRampRenderer, IRasterRenderer, IRasterStretch
    {
        public void ResetLabels() { }
        public void Update() { }
        public ESRI.ArcGIS.Geodatabase.IRaster Raster { get; set; }
        public int BandIndex { get; set; }
        public ESRI.ArcGIS.Display.IColorRamp ColorRamp { get; set; }
        public esriRasterStretchTypesEnum StretchType { get; set; }
        public double StandardDeviationsParam { get; set; }
    }
}
