// Stand-in for the host's type ESRI.ArcGIS.Display.DisplayTransformation.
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
    public class DisplayTransformation : IDisplayTransformation
    {
        // The map-to-screen transformation of a view: its visible map extent and its frame in pixels (nothing is drawn).
        public IEnvelope VisibleBounds { get; set; } = new ESRI.ArcGIS.Geometry.Envelope();
        public tagRECT DeviceFrame { get; set; } = new tagRECT { right = 800, bottom = 600 };
    }
}
