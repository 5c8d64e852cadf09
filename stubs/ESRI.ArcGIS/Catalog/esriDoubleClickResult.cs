// Stand-in for the host's type ESRI.ArcGIS.Catalog.esriDoubleClickResult.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Framework;

namespace ESRI.ArcGIS.Catalog
{
    public enum esriDoubleClickResult
    {
        esriDCRDefault = 0,
        esriDCRChooseAndDismiss = 1,
        esriDCRShowChildren = 2
    }
}
