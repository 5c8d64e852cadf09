// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPDoubleType: the double data type (the class GPDoubleTypeClass under its coclass name).
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPDoubleType : GPDoubleTypeClass { }
}
