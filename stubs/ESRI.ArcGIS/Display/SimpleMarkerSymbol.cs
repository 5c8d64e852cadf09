// Stand-in for the host's type ESRI.ArcGIS.Display.SimpleMarkerSymbol.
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
    public class SimpleMarkerSymbol : ISimpleMarkerSymbol, ISymbol
    {
        public IColor Color { get; set; }
        public double Size { get; set; } = 8;
        public double Angle { get; set; }
        public double XOffset { get; set; }
        public double YOffset { get; set; }
        public esriSimpleMarkerStyle Style { get; set; }
        public bool Outline { get; set; }
        public double OutlineSize { get; set; }
        public IColor OutlineColor { get; set; }
        public esriRasterOpCode ROP2 { get; set; } = esriRasterOpCode.esriROPCopyPen;
    }
}
