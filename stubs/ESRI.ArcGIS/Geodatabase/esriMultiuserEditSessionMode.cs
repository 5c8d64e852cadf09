// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.esriMultiuserEditSessionMode.
namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriMultiuserEditSessionMode
    {
        esriMESMVersioned = 0,
        esriMESMNonVersioned = 1
    }
}
