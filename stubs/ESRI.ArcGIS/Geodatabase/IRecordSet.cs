// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IRecordSet: a set of records (its source table).
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IRecordSet
    {
        ITable Table { get; }
    }
}
