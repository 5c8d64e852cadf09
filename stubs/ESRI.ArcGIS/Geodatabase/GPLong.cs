// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPLong: a long value (the class GPLongClass under its coclass name).
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPLong : GPLongClass { }
}
