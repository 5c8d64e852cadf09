// Stand-in for the host's type ESRI.ArcGIS.Geometry.ITopologicalOperator4.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface ITopologicalOperator4 : ITopologicalOperator3
    {
    }
}
