// Stand-in for the host's ESRI.ArcGIS.GeoprocessingUI.GPToolCommandHelper: keeps the tool it is given and opens its
// dialog (GPToolDialog: the tool's parameters, filled with the values passed, else the tool's defaults; OK runs the
// tool). InvokeModal's result is true when the tool ran without an error. Invoke opens the same dialog, modal here too
// (the host's is modeless), so that the start's dialog watcher answers it like any form.
namespace ESRI.ArcGIS.GeoprocessingUI
{
    [System.Runtime.InteropServices.ProgId("esriGeoprocessingUI.GPToolCommandHelper")]
    public class GPToolCommandHelper : ESRI.ArcGIS.Geoprocessing.IGPToolCommandHelper2
    {
        public ESRI.ArcGIS.Geoprocessing.IGPTool Tool { get; private set; }
        public void SetTool(ESRI.ArcGIS.Geoprocessing.IGPTool tool) { Tool = tool; }
        public void Invoke(object parameters) { Show(parameters as ESRI.ArcGIS.esriSystem.IArray); }
        public void InvokeModal(int hWnd, ESRI.ArcGIS.esriSystem.IArray parameters, ref bool result, object messages) { result = Show(parameters); }

        private bool Show(ESRI.ArcGIS.esriSystem.IArray values)
        {
            if (Tool == null) return false;
            using (var dialog = new GPToolDialog(Tool, values))
            {
                dialog.ShowDialog();
                return dialog.Ran;
            }
        }
    }
}
