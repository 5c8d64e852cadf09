// Stand-in for the host's type ESRI.ArcGIS.Carto.LegendGroup.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.Carto
{
    [System.Runtime.InteropServices.ProgId("esriCarto.LegendGroup")]
    public class LegendGroup : ILegendGroup
    {
        public string Heading { get; set; } = "";
        public bool Visible { get; set; } = true;
    }
}
