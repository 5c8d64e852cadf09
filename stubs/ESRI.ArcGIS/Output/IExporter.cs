// Stand-in for the host's type ESRI.ArcGIS.Output.IExporter.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.Output
{
    public interface IExporter
    {
        IEnvelope PixelBounds { get; set; }
        string ExportFileName { get; set; }
        double Resolution { get; set; }
        int StartExporting();
        void FinishExporting();
    }
}
