// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IRasterWorkspaceEx.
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
    public interface IRasterWorkspaceEx
    {
        IRasterDataset OpenRasterDataset(string Name);
        IRasterCatalog OpenRasterCatalog(string name);
    }
}
