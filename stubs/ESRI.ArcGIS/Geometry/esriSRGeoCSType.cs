// Stand-in for the host's type ESRI.ArcGIS.Geometry.esriSRGeoCSType.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public enum esriSRGeoCSType
    {
        esriSRGeoCS_WGS1984 = 4326, esriSRGeoCS_NAD1983 = 4269, esriSRGeoCS_NAD1927 = 4267
    }
}
