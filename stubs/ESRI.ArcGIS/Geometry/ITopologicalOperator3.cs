// Stand-in for the host's type ESRI.ArcGIS.Geometry.ITopologicalOperator3.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface ITopologicalOperator3 : ITopologicalOperator2
    {
    }
}
