// Stand-in for the host's type ESRI.ArcGIS.Framework.ProgressDialogFactoryClass.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.Framework
{
    [System.Runtime.InteropServices.ProgId("esriFramework.ProgressDialogFactory")]
    public class ProgressDialogFactoryClass : IProgressDialogFactory
    {
        /// <summary>A new progress dialog tied to the cancel tracker.</summary>
        public IStepProgressor Create(ITrackCancel trackCancel, int hWnd) { return new ProgressDialog { TrackCancel = trackCancel }; }
    }
}
