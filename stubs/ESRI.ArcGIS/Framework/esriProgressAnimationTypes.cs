// Stand-in for the host's type ESRI.ArcGIS.Framework.esriProgressAnimationTypes.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.Framework
{
    public enum esriProgressAnimationTypes { esriProgressSpiral = 0, esriDownloadFile = 1, esriProgressGlobe = 2, esriProgressSpinner = 3 }
}
