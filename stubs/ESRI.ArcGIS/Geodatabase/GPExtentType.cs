// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPExtentType: the extent data type (the class GPExtentTypeClass under its coclass name).
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPExtentType : GPExtentTypeClass { }
}
