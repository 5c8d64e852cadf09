// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.TableName.
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>The name of a table.</summary>
    [ProgId("esriGeodatabase.TableName")]
    public class TableName : DatasetName, ITableName
    {
        public TableName() { Type = esriDatasetType.esriDTTable; }
    }
}
