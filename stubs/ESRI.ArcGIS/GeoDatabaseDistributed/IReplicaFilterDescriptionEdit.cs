// Stand-in for the host's type ESRI.ArcGIS.GeoDatabaseDistributed.IReplicaFilterDescriptionEdit.
namespace ESRI.ArcGIS.GeoDatabaseDistributed
{
    public interface IReplicaFilterDescriptionEdit
    {
        void set_RowsType(int index, esriRowsType rowsType);
        esriRowsType get_RowsType(int index);
    }
}
