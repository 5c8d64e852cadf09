// Stand-in for the host's type ESRI.ArcGIS.Display.ITextSymbol.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.Display
{
    public interface ITextSymbol : ISymbol
    {
        esriTextHorizontalAlignment HorizontalAlignment { get; set; }
        double Angle { get; set; }
        double Size { get; set; }
        IColor Color { get; set; }
        void GetTextSize(int hDC, IDisplayTransformation transformation, string text, out double xSize, out double ySize);
    }
}
