// Stand-in for the host's type ESRI.ArcGIS.esriSystem.ESRILicenseInfoClass.
using System;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.Catalog;

namespace ESRI.ArcGIS.esriSystem
{
    /// <summary>
    /// Every product reads unlicensed here, the default product always Viewer.
    /// </summary>
    public class ESRILicenseInfoClass : ESRILicenseInfo
    {
    }
}
