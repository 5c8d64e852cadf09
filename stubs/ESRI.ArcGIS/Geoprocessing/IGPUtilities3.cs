// Stand-in for the host's type ESRI.ArcGIS.Geoprocessing.IGPUtilities3.
using System;

namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPUtilities3 : IGPUtilities2
    {
    }
}
