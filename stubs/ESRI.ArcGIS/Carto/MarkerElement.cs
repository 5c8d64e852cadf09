// Stand-in for the host's type ESRI.ArcGIS.Carto.MarkerElement.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.Catalog;

namespace ESRI.ArcGIS.Carto
{
    [System.Runtime.InteropServices.ProgId("esriCarto.MarkerElement")]
    public class MarkerElement : IElement, IElementProperties, IMarkerElement
    {
        // A named graphic element with its geometry and symbol (nothing is drawn).
        public IGeometry Geometry { get; set; }
        public void QueryBounds(ESRI.ArcGIS.Display.IDisplay Display, IEnvelope Bounds) { if (Geometry != null && Bounds != null) Geometry.QueryEnvelope(Bounds); }
        /// <summary>
        /// Draws nothing, unlike ArcObjects, which renders the element on the display.
        /// </summary>
        public void Draw(ESRI.ArcGIS.Display.IDisplay Display, ESRI.ArcGIS.esriSystem.ITrackCancel TrackCancel) { }
        public string Name { get; set; } = "";
        public IMarkerSymbol Symbol { get; set; }
    }
}
