// Stand-in for the host's type ESRI.ArcGIS.Carto.TinLayer.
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
    [System.Runtime.InteropServices.ProgId("esriCarto.TinLayer")]
    public class TinLayer : ITinLayer
    {
        // A TIN layer keeping its name and dataset (no drawing).
        public string Name { get; set; } = "";
        public bool Valid { get { return Dataset != null; } }
        public bool Visible { get; set; } = true;
        public object Dataset { get; set; }
    }
}
