// Stand-in for the host's type ESRI.ArcGIS.Carto.ILegendInfo.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.Carto
{
    public interface ILegendInfo
    {
        /// <summary>
        /// An array here, where the host's interface reads one group by its index.
        /// </summary>
        ILegendGroup[] LegendGroup { get; }
        int LegendGroupCount { get; }
        object LegendItem { get; set; }
    }
}
