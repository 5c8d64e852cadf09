// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IQueryDef.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IQueryDef
    {
    }
}
