// Stand-in for the host's type ESRI.ArcGIS.Geometry.IRelationalOperator.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IRelationalOperator
    {
        bool Contains(IGeometry other);
        bool Within(IGeometry other);
        bool Disjoint(IGeometry other);
        bool Touches(IGeometry other);
        bool Overlaps(IGeometry other);
        bool Crosses(IGeometry other);
        bool Equals(IGeometry other);
        bool Relation(IGeometry other, string relationDescription);
    }
}
