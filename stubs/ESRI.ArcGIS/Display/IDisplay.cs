// Stand-in for the host's type ESRI.ArcGIS.Display.IDisplay.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Catalog;

namespace ESRI.ArcGIS.Display
{
    public interface IDisplay
    {
        IDisplayTransformation DisplayTransformation { get; set; }
        void StartDrawing(int hDC, short cacheID);
        void FinishDrawing();
        void SetSymbol(ISymbol sym);
        void DrawPoint(IGeometry Point);
        void DrawMultipoint(IGeometry Multipoint);
        void DrawPolyline(IGeometry Polyline);
        void DrawPolygon(IGeometry Polygon);
        int hDC { get; }
        void DrawText(IGeometry Geometry, string Text);
        void DrawRectangle(IEnvelope rectangle);
    }
}
