// Stand-in for the host's type ESRI.ArcGIS.esriSystem.ESRILicenseInfo.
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
    public class ESRILicenseInfo : IESRILicenseInfo
    {
        // No licence can be had here: every product answers "not licensed".
        public bool IsLicensed(esriProductCode ProductCode) { return false; }
        public esriProductCode DefaultProduct => esriProductCode.esriProductCodeViewer;
    }
}
