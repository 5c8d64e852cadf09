// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IQueryFilterDefinition.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IQueryFilterDefinition
    {
        string PostfixClause { get; set; }
    }
}
