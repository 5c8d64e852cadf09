// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPDouble: a double value (the class GPDoubleClass under its coclass name).
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPDouble : GPDoubleClass { }
}
