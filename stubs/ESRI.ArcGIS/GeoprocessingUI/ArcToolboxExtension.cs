// Stand-in for the host's ESRI.ArcGIS.GeoprocessingUI.ArcToolboxExtension: the application's toolbox extension; its
// toolbox holds the functions of the registered geoprocessing function factories.
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.GeoprocessingUI
{
    [System.Runtime.InteropServices.ProgId("esriGeoprocessingUI.ArcToolboxExtension")]
    public class ArcToolboxExtension : IArcToolboxExtension, IExtension
    {
        public const string ExtensionName = "ArcToolbox";
        public IArcToolbox ArcToolbox { get; } = new ArcToolbox();
        public string Name { get { return ExtensionName; } }
        public void Startup(ref object initializationData) { }
        public void Shutdown() { }
    }
}
