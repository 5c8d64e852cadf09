// Stand-in for the host's type ESRI.ArcGIS.GeoAnalyst.RasterNeighborhoodClass.
using System;

namespace ESRI.ArcGIS.GeoAnalyst
{
    public class RasterNeighborhoodClass : RasterNeighborhood { }
}
