// Stand-in for the host's ESRI.ArcGIS.Geodatabase.DEFileTypeClass: the file data type.
namespace ESRI.ArcGIS.Geodatabase
{
    public class DEFileTypeClass : IGPDataType
    {
    }
}
