// Stand-in for the host's type ESRI.ArcGIS.Display.IColor.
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
    public interface IColor
    {
        int RGB { get; set; }
        bool NullColor { get; set; }
        byte Transparency { get; set; }
    }
}
