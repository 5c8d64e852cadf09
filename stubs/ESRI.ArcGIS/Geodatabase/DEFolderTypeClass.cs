// Stand-in for the host's ESRI.ArcGIS.Geodatabase.DEFolderTypeClass: the folder data type.
namespace ESRI.ArcGIS.Geodatabase
{
    public class DEFolderTypeClass : IGPDataType
    {
    }
}
