// Stand-in for the host's type ESRI.ArcGIS.Display.esriColorRampAlgorithm.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.Display
{
    public enum esriColorRampAlgorithm { esriHSVAlgorithm = 0, esriCIELabAlgorithm = 1, esriLabLChAlgorithm = 2 }
}
