// Stand-in for the host's type ESRI.ArcGIS.ADF.ComReleaser.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.ADF
{
    /// <summary>Releases COM objects; the stand-in's own objects are managed ones and have nothing to release.</summary>
    public class ComReleaser : IDisposable
    {
        private readonly List<object> objects = new List<object>();
        public void ManageLifetime(object o) { objects.Add(o); }
        public void Dispose() { foreach (object o in objects) ReleaseCOMObject(o); objects.Clear(); }
        public static void ReleaseCOMObject(object o)
        {
            if (o != null && Marshal.IsComObject(o)) Marshal.ReleaseComObject(o);
        }
    }
}
