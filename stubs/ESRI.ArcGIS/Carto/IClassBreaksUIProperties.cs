// Stand-in for the host's type ESRI.ArcGIS.Carto.IClassBreaksUIProperties.
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Carto
{
    /// <summary>LowBreak(i) is an array sized by the renderer's BreakCount, so a caller reads and sets an element.</summary>
    public interface IClassBreaksUIProperties
    {
        string ColorRamp { get; set; }
        UID Method { get; set; }
        double[] LowBreak { get; }
        bool ShowClassGaps { get; set; }
    }
}
