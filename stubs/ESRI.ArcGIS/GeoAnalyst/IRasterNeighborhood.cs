// Stand-in for the host's type ESRI.ArcGIS.GeoAnalyst.IRasterNeighborhood.
using System;

namespace ESRI.ArcGIS.GeoAnalyst
{
    public interface IRasterNeighborhood
    {
        void SetCircle(double radius, esriGeoAnalysisUnitsEnum units);
        void SetRectangle(double width, double height, esriGeoAnalysisUnitsEnum units);
        void SetAnnulus(double innerRadius, double outerRadius, esriGeoAnalysisUnitsEnum units);
    }
}
