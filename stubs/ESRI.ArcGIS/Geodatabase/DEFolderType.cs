// Stand-in for the host's ESRI.ArcGIS.Geodatabase.DEFolderType: the folder data type (the class DEFolderTypeClass under its coclass name).
namespace ESRI.ArcGIS.Geodatabase
{
    public class DEFolderType : DEFolderTypeClass { }
}
