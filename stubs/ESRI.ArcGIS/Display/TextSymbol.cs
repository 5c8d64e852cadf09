// Stand-in for the host's type ESRI.ArcGIS.Display.TextSymbol.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.Display
{
    [System.Runtime.InteropServices.ProgId("esriDisplay.TextSymbol")]
    public class TextSymbol : ISimpleTextSymbol
    {
        // Keeps its settings; a text's size is taken as 0.6 by 1.2 of the point size per character.
        public esriTextHorizontalAlignment HorizontalAlignment { get; set; }
        public double Angle { get; set; }
        public double Size { get; set; } = 8;
        public IColor Color { get; set; }
        public esriRasterOpCode ROP2 { get; set; }
        public void GetTextSize(int hDC, IDisplayTransformation transformation, string text, out double xSize, out double ySize)
        {
            xSize = (text ?? "").Length * Size * 0.6;
            ySize = Size * 1.2;
        }
    }
}
