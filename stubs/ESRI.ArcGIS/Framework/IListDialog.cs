// Stand-in for the host's type ESRI.ArcGIS.Framework.IListDialog.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.Catalog;

namespace ESRI.ArcGIS.Framework
{
    public interface IListDialog
    {
        void AddString(string text);
        bool DoModal(string title, object initialChoice, int hWnd);
        int Choice { get; }
    }
}
