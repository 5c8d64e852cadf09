// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.esriJoinType.
namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriJoinType
    {
        esriLeftInnerJoin = 0,
        esriLeftOuterJoin = 1
    }
}
