// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IPnt.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IPnt
    {
        double X { get; set; }
        double Y { get; set; }
        void SetCoords(double dX, double dY);
    }
}
