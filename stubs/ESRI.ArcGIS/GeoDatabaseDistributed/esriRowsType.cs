// Stand-in for the host's type ESRI.ArcGIS.GeoDatabaseDistributed.esriRowsType.
namespace ESRI.ArcGIS.GeoDatabaseDistributed
{
    public enum esriRowsType
    {
        esriRowsTypeNone = 0,
        esriRowsTypeAll = 1,
        esriRowsTypeFilter = 2,
    }
}
