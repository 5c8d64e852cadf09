// Stand-in for the host's type ESRI.ArcGIS.Display.esriRasterOpCode.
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
    public enum esriRasterOpCode
    {
        esriROPBlack = 1, esriROPNotMergePen = 2, esriROPMaskNotPen = 3, esriROPNotCopyPen = 4, esriROPMaskPenNot = 5,
        esriROPNot = 6, esriROPXOrPen = 7, esriROPNotMaskPen = 8, esriROPMaskPen = 9, esriROPNotXOrPen = 10,
        esriROPNOP = 11, esriROPMergeNotPen = 12, esriROPCopyPen = 13, esriROPMergePenNot = 14, esriROPMergePen = 15, esriROPWhite = 16
    }
}
