// Stand-in for the host's type ESRI.ArcGIS.Geometry.IPolyline.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IPolyline : IPolycurve
    {
        void SimplifyNetwork();
    }
}
