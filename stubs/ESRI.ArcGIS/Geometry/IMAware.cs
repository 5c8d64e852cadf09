// Stand-in for the host's type ESRI.ArcGIS.Geometry.IMAware.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IMAware
    {
        bool MAware { get; set; }
        bool MSimple { get; }
        void DropMs();
    }
}
