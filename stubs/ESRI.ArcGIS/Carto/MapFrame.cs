// Stand-in for the host's type ESRI.ArcGIS.Carto.MapFrame.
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
    [System.Runtime.InteropServices.ProgId("esriCarto.MapFrame")]
    public class MapFrame : IMapFrame, IElement, IElementProperties
    {
        // The page element that frames a map (nothing is drawn).
        public IMap Map { get; set; }
        public IGeometry Geometry { get; set; }
        public void QueryBounds(ESRI.ArcGIS.Display.IDisplay Display, IEnvelope Bounds) { if (Geometry != null && Bounds != null) Geometry.QueryEnvelope(Bounds); }
        public void Draw(ESRI.ArcGIS.Display.IDisplay Display, ESRI.ArcGIS.esriSystem.ITrackCancel TrackCancel) { }
        /// <summary>The frame's element name: its map's name unless set.</summary>
        public string Name { get { return name ?? (Map != null ? Map.Name : ""); } set { name = value; } }
        private string name;
    }
}
