// Stand-in for the host's type ESRI.ArcGIS.Display.SimpleLineSymbol.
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
    public class SimpleLineSymbol : ISimpleLineSymbol, ISymbol
    {
        public IColor Color { get; set; }
        public double Width { get; set; } = 1;
        public esriSimpleLineStyle Style { get; set; }
        public esriRasterOpCode ROP2 { get; set; } = esriRasterOpCode.esriROPCopyPen;
    }
}
