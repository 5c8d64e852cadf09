// Stand-in for the host's type ESRI.ArcGIS.Output.JpegExporterClass.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.Output
{
    /// <summary>The older JPEG exporter: the same as ExportJPEG (a blank picture of the pixel bounds).</summary>
    public class JpegExporterClass : ExportJPEG, IExporter { }
}
