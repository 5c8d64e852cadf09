// Stand-in for the host's ESRI.ArcGIS.GeoprocessingUI.GPToolCommandHelper: keeps the tool it is given. A tool's
// dialog can't be shown here, so Invoke does nothing and InvokeModal answers as a cancelled dialog (result false).
namespace ESRI.ArcGIS.GeoprocessingUI
{
    [System.Runtime.InteropServices.ProgId("esriGeoprocessingUI.GPToolCommandHelper")]
    public class GPToolCommandHelper : ESRI.ArcGIS.Geoprocessing.IGPToolCommandHelper2
    {
        public ESRI.ArcGIS.Geoprocessing.IGPTool Tool { get; private set; }
        public void SetTool(ESRI.ArcGIS.Geoprocessing.IGPTool tool) { Tool = tool; }
        public void Invoke(object parameters) { }
        public void InvokeModal(int hWnd, ESRI.ArcGIS.esriSystem.IArray parameters, ref bool result, object messages) { result = false; }
    }
}
