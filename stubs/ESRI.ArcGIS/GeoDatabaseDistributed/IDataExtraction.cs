// Stand-in for the host's type ESRI.ArcGIS.GeoDatabaseDistributed.IDataExtraction.
namespace ESRI.ArcGIS.GeoDatabaseDistributed
{
    public interface IDataExtraction
    {
        void Extract(IReplicaDescription pReplicaDescription, bool reuseSchema);
    }
}
