// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.TableNameClass.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public class TableNameClass : TableName { }
}
