// Stand-in for the host's type ESRI.ArcGIS.Display.esriSimpleLineStyle.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Catalog;

namespace ESRI.ArcGIS.Display
{
    public enum esriSimpleLineStyle
    {
        esriSLSSolid = 0, esriSLSDash = 1, esriSLSDot = 2, esriSLSDashDot = 3, esriSLSDashDotDot = 4, esriSLSNull = 5, esriSLSInsideFrame = 6
    }
}
