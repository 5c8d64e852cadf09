// Stand-in for the host's type ESRI.ArcGIS.Geometry.IZ2.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IZ2 : IZ
    {
        void SetNonSimpleZs(double value);
    }
}
