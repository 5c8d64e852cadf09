// Stand-in for the host's command that opens and closes the geoprocessing Command Line window
// (esriGeoprocessingUI.GPCommandLineCmd): each click opens or closes it, kept as Checked (no window drawn here).
using System.Runtime.InteropServices;
using ESRI.ArcGIS.SystemUI;

namespace ESRI.ArcGIS.GeoprocessingUI
{
    [ProgId("esriGeoprocessingUI.GPCommandLineCmd")]
    public class GPCommandLineCmd : ICommand
    {
        public int Bitmap { get { return 0; } }
        public string Caption { get { return "Command Line"; } }
        public string Category { get { return "Geoprocessing"; } }
        public bool Checked { get; private set; }
        public bool Enabled { get { return true; } }
        public int HelpContextID { get { return 0; } }
        public string HelpFile { get { return null; } }
        public string Message { get { return "Opens the geoprocessing command line window"; } }
        public string Name { get { return "Geoprocessing_CommandLine"; } }
        public string Tooltip { get { return Caption; } }
        public void OnCreate(object hook) { }
        public void OnClick() { Checked = !Checked; }
    }
}
