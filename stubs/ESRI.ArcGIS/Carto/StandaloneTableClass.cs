// Stand-in for the host's ESRI.ArcGIS.Carto.StandaloneTableClass: StandaloneTable under its COM class name.
namespace ESRI.ArcGIS.Carto
{
    public class StandaloneTableClass : StandaloneTable
    {
    }
}
