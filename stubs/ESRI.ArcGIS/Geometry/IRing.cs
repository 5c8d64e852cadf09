// Stand-in for the host's type ESRI.ArcGIS.Geometry.IRing.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IRing : ICurve
    {
        bool IsExterior { get; }
        void Close();
    }
}
