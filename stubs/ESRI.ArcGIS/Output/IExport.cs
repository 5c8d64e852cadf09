// Stand-in for the host's type ESRI.ArcGIS.Output.IExport.
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Output
{
    /// <summary>
    /// Declares only some of the real IExport's members; the real interface also has others, such
    /// as Filter and Name.
    /// </summary>
    public interface IExport
    {
        string ExportFileName { get; set; }
        double Resolution { get; set; }
        IEnvelope PixelBounds { get; set; }
        int StartExporting();
        void FinishExporting();
        void Cleanup();
    }
}
