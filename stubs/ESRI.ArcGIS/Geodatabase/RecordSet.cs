// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.RecordSet: keeps the source table and filter it is given.
namespace ESRI.ArcGIS.Geodatabase
{
    [System.Runtime.InteropServices.ProgId("esriGeodatabase.RecordSet")]
    public class RecordSet : IRecordSetInit
    {
        public ITable SourceTable { get; private set; }
        public IQueryFilter QueryFilter { get; private set; }
        public void SetSourceTable(ITable table, IQueryFilter queryFilter) { SourceTable = table; QueryFilter = queryFilter; }
    }
}
