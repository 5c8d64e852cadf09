// Stand-in for the host's type ESRI.ArcGIS.GeoAnalyst.esriRasterVerifyEnum.
using System;

namespace ESRI.ArcGIS.GeoAnalyst
{
    public enum esriRasterVerifyEnum
    {
        esriRasterVerifyOn = 1, esriRasterVerifyOff = 2, esriRasterVerifyError = 3
    }
}
