// Stand-in for the host's type ESRI.ArcGIS.Display.ScreenDisplay.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.Catalog;

namespace ESRI.ArcGIS.Display
{
    public class ScreenDisplay : IScreenDisplay
    {
        // A view's display: keeps its transformation and the symbol set; drawing draws nothing.
        public IDisplayTransformation DisplayTransformation { get; set; } = new DisplayTransformation();
        public short ActiveCache { get; set; }
        public ISymbol Symbol { get; private set; }
        /// <summary>
        /// Drawing calls do nothing and hDC is 0, unlike ArcObjects, whose screen display draws
        /// into its window's device context.
        /// </summary>
        public void StartDrawing(int hDC, short cacheID) { }
        public void FinishDrawing() { }
        public void SetSymbol(ISymbol sym) { Symbol = sym; }
        public void DrawPoint(IGeometry Point) { }
        public void DrawMultipoint(IGeometry Multipoint) { }
        public void DrawPolyline(IGeometry Polyline) { }
        public void DrawPolygon(IGeometry Polygon) { }
        public int hDC { get { return 0; } }
        public void DrawText(IGeometry Geometry, string Text) { }
        public void DrawRectangle(IEnvelope rectangle) { }
    }
}
