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
        /// <summary>A pixel of the frame (y counts down from the top) as the point of the visible bounds it shows.</summary>
        public IPoint ToMapPoint(int x, int y)
        {
            var f = DeviceFrame; var b = VisibleBounds;
            double w = Math.Max(1, f.right - f.left), h = Math.Max(1, f.bottom - f.top);
            var p = new ESRI.ArcGIS.Geometry.Point();
            p.PutCoords(b.XMin + (x - f.left) * (b.XMax - b.XMin) / w, b.YMax - (y - f.top) * (b.YMax - b.YMin) / h);
            p.SpatialReference = b.SpatialReference;
            return p;
        }
    }
}
