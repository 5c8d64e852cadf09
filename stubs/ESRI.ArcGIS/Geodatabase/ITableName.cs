// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.ITableName.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface ITableName
    {
    }
}
