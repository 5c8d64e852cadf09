// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPLongType: the long data type (the class GPLongTypeClass under its coclass name).
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPLongType : GPLongTypeClass { }
}
