// Stand-in for the host's type ESRI.ArcGIS.GeoDatabaseDistributed.IReplicaDescription2.
namespace ESRI.ArcGIS.GeoDatabaseDistributed
{
    public interface IReplicaDescription2 : IReplicaDescription
    {
        bool get_TableExcluded(int index);
        void set_TableExcluded(int index, bool excluded);
    }
}
