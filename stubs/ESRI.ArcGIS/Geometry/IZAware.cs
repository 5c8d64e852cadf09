// Stand-in for the host's type ESRI.ArcGIS.Geometry.IZAware.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IZAware
    {
        bool ZAware { get; set; }
        bool ZSimple { get; }
        void DropZs();
    }
}
