// Stand-in for the host's type ESRI.ArcGIS.Carto.ILegendGroup.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.Carto
{
    public interface ILegendGroup
    {
        string Heading { get; set; }
        bool Visible { get; set; }
    }
}
