// Stand-in for the host's type ESRI.ArcGIS.Geometry.ITopologicalOperator2.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface ITopologicalOperator2 : ITopologicalOperator
    {
        new bool IsKnownSimple_2 { set; }
        bool IsSimple { get; }
    }
}
