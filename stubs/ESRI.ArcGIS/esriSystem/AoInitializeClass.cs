// Stand-in for the host's type ESRI.ArcGIS.esriSystem.AoInitializeClass.
namespace ESRI.ArcGIS.esriSystem
{
    public class AoInitializeClass : AoInitialize { }
}
