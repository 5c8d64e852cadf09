// Stand-in for the host's type ESRI.ArcGIS.GeoAnalyst.RasterAnalysisClass.
using System;

namespace ESRI.ArcGIS.GeoAnalyst
{
    public class RasterAnalysisClass : RasterAnalysis { }
}
