// Stand-in for the host's type ESRI.ArcGIS.esriSystem.IProgressor.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.esriSystem
{
    public interface IProgressor
    {
        string Message { get; set; }
        void Show();
        void Hide();
    }
}
