// Stand-in for the host's type ESRI.ArcGIS.Geometry.esriSRGeoType.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public enum esriSRGeoType
    {
        esriSRGeo_NAD1983 = 4269, esriSRGeo_WGS1984 = 4326
    }
}
