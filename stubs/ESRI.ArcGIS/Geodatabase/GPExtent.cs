// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPExtent: an extent value (the class GPExtentClass under its coclass name).
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPExtent : GPExtentClass { }
}
