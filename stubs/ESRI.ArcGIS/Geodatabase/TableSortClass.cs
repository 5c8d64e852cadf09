// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.TableSortClass.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public class TableSortClass : TableSort { }
}
