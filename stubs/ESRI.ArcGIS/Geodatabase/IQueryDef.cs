// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IQueryDef.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IQueryDef
    {
        string Tables { get; set; }
        string SubFields { get; set; }
        string WhereClause { get; set; }
        ICursor Evaluate();
    }
}
