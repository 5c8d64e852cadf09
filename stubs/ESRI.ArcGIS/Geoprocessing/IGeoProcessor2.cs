// Stand-in for the host's type ESRI.ArcGIS.Geoprocessing.IGeoProcessor2.
using System;

namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGeoProcessor2 : IGeoProcessor
    {
    }
}
