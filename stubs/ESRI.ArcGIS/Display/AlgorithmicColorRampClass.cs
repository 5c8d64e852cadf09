// Stand-in for the host's type ESRI.ArcGIS.Display.AlgorithmicColorRampClass.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.Display
{
    public class AlgorithmicColorRampClass : AlgorithmicColorRamp { }
}
