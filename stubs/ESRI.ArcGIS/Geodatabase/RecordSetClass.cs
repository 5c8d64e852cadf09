// Stand-in for the host's ESRI.ArcGIS.Geodatabase.RecordSetClass: the records of a source table (COM class name).
namespace ESRI.ArcGIS.Geodatabase
{
    public class RecordSetClass : RecordSet, IRecordSet
    {
        public ITable Table { get { return SourceTable; } }
    }
}
