// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IRasterStorageDef.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.Catalog;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IRasterStorageDef
    {
        int CompressionQuality { get; set; }
        esriRasterCompressionType CompressionType { get; set; }
        rstResamplingTypes PyramidResampleType { get; set; }
        int PyramidLevel { get; set; }
    }
}
