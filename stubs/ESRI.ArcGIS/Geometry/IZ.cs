// Stand-in for the host's type ESRI.ArcGIS.Geometry.IZ.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IZ
    {
        void SetConstantZ(double zLevel);
        void CalculateNonSimpleZs();
    }
}
