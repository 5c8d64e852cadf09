// Stand-in for the host's type ESRI.ArcGIS.Carto.IClassBreaksRenderer.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.Carto
{
    /// <summary>Symbol(i), Break(i) and Label(i) are arrays sized by BreakCount, so a caller reads and sets an element.</summary>
    public interface IClassBreaksRenderer
    {
        string Field { get; set; }
        double MinimumBreak { get; set; }
        int BreakCount { get; set; }
        ISymbol[] Symbol { get; }
        double[] Break { get; }
        string[] Label { get; }
    }
}
