// Stand-in for the host's type ESRI.ArcGIS.Geometry.IRelationalOperator2.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IRelationalOperator2 : IRelationalOperator
    {
    }
}
