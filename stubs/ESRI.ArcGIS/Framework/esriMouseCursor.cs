// Stand-in for the host's type ESRI.ArcGIS.Framework.esriMouseCursor.
namespace ESRI.ArcGIS.Framework
{
    public enum esriMouseCursor
    {
        esriMCDefault = 0,
        esriMCArrow = 1,
        esriMCHourglass = 2
    }
}
