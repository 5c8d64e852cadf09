// Stand-in for the host's type ESRI.ArcGIS.Framework.IProgressDialog2.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.Framework
{
    public interface IProgressDialog2
    {
        string Description { get; set; }
        string Title { get; set; }
        esriProgressAnimationTypes Animation { get; set; }
        bool CancelEnabled { get; set; }
        void ShowDialog();
        void HideDialog();
    }
}
