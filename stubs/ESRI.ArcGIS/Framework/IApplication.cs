// Stand-in for the host's ESRI.ArcGIS.Framework.IApplication: the running application as the parts see it.
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Framework
{
    public interface IApplication
    {
        string Caption { get; set; }
        string Name { get; }
        int hWnd { get; }
        IDocument Document { get; }
        IStatusBar StatusBar { get; }
        ICommandItem CurrentTool { get; set; }
        ITemplates Templates { get; }
        IExtension FindExtensionByCLSID(UID extensionCLSID);
        IExtension FindExtensionByName(string extensionName);
        void Shutdown();
    }
}
