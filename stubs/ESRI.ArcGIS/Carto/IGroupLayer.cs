// Stand-in for the host's type ESRI.ArcGIS.Carto.IGroupLayer.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.Catalog;

namespace ESRI.ArcGIS.Carto
{
    public interface IGroupLayer
    {
        string Name { get; set; }
        void Add(ILayer layer);
    }
}
