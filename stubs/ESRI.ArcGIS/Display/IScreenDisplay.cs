// Stand-in for the host's type ESRI.ArcGIS.Display.IScreenDisplay.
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
    public interface IScreenDisplay : IDisplay
    {
        short ActiveCache { get; set; }
    }
}
