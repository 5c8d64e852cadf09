// Stand-in for the host's type ESRI.ArcGIS.Framework.MouseCursor.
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
    [System.Runtime.InteropServices.ProgId("esriFramework.MouseCursor")]
    public class MouseCursor : IMouseCursor
    {
        // Sets the shape of the mouse pointer over the application (2 = wait, 0 = the default arrow).
        public object Cursor { get; private set; }
        public void SetCursor(object cursorID)
        {
            Cursor = cursorID;
            int id = cursorID is int i ? i : (cursorID is short s ? s : 0);
            System.Windows.Forms.Cursor.Current = id == 2 ? System.Windows.Forms.Cursors.WaitCursor : System.Windows.Forms.Cursors.Default;
        }
    }
}
