// Stand-in for the host's type ESRI.ArcGIS.Catalog.GxLayerClass: the class GxLayer under its class name.
namespace ESRI.ArcGIS.Catalog
{
    public class GxLayerClass : GxLayer { }
}
