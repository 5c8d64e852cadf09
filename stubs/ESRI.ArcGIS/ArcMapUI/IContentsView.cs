// Stand-in for the host's type ESRI.ArcGIS.ArcMapUI.IContentsView.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.ArcMapUI
{
    /// <summary>
    /// This declares only Refresh, while ArcMap's IContentsView has more members.
    /// </summary>
    public interface IContentsView
    {
        void Refresh(object Item);
    }
}
