// Stand-in for the host's type ESRI.ArcGIS.GeoAnalyst.RasterNeighborhood.
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.GeoAnalyst
{
    /// <summary>A neighbourhood shape and size, kept as set.</summary>
    [ProgId("esriGeoAnalyst.RasterNeighborhood")]
    public class RasterNeighborhood : IRasterNeighborhood
    {
        public string Shape { get; private set; } = "";
        public double Width { get; private set; }
        public double Height { get; private set; }
        public esriGeoAnalysisUnitsEnum Units { get; private set; }
        public void SetCircle(double radius, esriGeoAnalysisUnitsEnum units) { Shape = "Circle"; Width = Height = radius; Units = units; }
        public void SetRectangle(double width, double height, esriGeoAnalysisUnitsEnum units) { Shape = "Rectangle"; Width = width; Height = height; Units = units; }
        public void SetAnnulus(double innerRadius, double outerRadius, esriGeoAnalysisUnitsEnum units) { Shape = "Annulus"; Width = innerRadius; Height = outerRadius; Units = units; }
    }
}
