// Stand-in for the host's ESRI.ArcGIS.Geodatabase.DEFileType: the file data type (the class DEFileTypeClass under its coclass name).
namespace ESRI.ArcGIS.Geodatabase
{
    public class DEFileType : DEFileTypeClass { }
}
