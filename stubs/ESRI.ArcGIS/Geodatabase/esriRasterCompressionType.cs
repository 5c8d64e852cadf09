// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.esriRasterCompressionType.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriRasterCompressionType
    {
        esriRasterCompressionUncompressed = 0, esriRasterCompressionLZ77 = 1, esriRasterCompressionJPEG = 2, esriRasterCompressionJPEG2000 = 3
    }
}
