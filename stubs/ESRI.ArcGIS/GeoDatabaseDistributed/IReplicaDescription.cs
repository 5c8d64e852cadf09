// Stand-in for the host's type ESRI.ArcGIS.GeoDatabaseDistributed.IReplicaDescription.
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.GeoDatabaseDistributed
{
    public interface IReplicaDescription
    {
        int TableNameCount { get; }
        IName get_TableName(int index);
        int FindTable(IName Name);
    }
}
