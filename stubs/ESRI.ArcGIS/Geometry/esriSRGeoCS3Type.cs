// Stand-in for the host's type ESRI.ArcGIS.Geometry.esriSRGeoCS3Type.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public enum esriSRGeoCS3Type
    {
        esriSRGeoCS_NAD1983HARN = 4152,
        esriSRGeoCS_NAD1983 = 4269
    }
}
