// Stand-in for the host's ESRI.ArcGIS.Framework.AppRef: the running map application. Every AppRef is a view of the one
// running application (its document, status bar, extensions and dockable windows are shared), as "New AppRef" is in the host.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Framework
{
    [ProgId("esriFramework.AppRef")]
    public class AppRef : IApplication, IMxApplication, IDockableWindowManager
    {
        private static readonly object gate = new object();
        private static MxDocument document;
        private static StatusBar statusBar = new StatusBar();
        private static TemplateList templates = new TemplateList();
        private static ICommandItem currentTool;
        private static string caption = "Untitled";
        private static readonly List<KeyValuePair<string[], IExtension>> extensions = new List<KeyValuePair<string[], IExtension>>();
        private static readonly List<KeyValuePair<string[], IDockableWindow>> dockableWindows = new List<KeyValuePair<string[], IDockableWindow>>();

        /// <summary>The handle of the program's main window (0 without one).</summary>
        public static int MainWindowHandle { get; set; }

        /// <summary>Raised by Shutdown after the extensions were shut down.</summary>
        public static event EventHandler ShutdownRequested;

        /// <summary>Starts afresh: a new document with an empty focus map, no extensions, no dockable windows.</summary>
        public static void Reset()
        {
            lock (gate)
            {
                extensions.Clear();
                dockableWindows.Clear();
                templates = new TemplateList();
                templates.Add("Normal.mxt");
                statusBar = new StatusBar();
                currentTool = null;
                document = new MxDocument(new AppRef());
            }
        }

        /// <summary>Names the open document's file (it is not read): Title is its file name, the last template its path.</summary>
        public static void SetDocumentPath(string path)
        {
            Doc.Title = System.IO.Path.GetFileName(path);
            var t = new TemplateList();
            t.Add("Normal.mxt");
            t.Add(System.IO.Path.GetFullPath(path));
            templates = t;
        }

        /// <summary>Keeps a started extension; ids are the names it is found by (ProgID, "{CLSID}", type name, name).</summary>
        public static void AddExtension(IExtension extension, params string[] ids)
        {
            lock (gate) { extensions.Add(new KeyValuePair<string[], IExtension>(ids ?? new string[0], extension)); }
        }

        public static IList<IExtension> Extensions
        {
            get { lock (gate) { return extensions.ConvertAll(e => e.Value).ToArray(); } }
        }

        /// <summary>Keeps a dockable window the program made from its definition.</summary>
        public static void AddDockableWindow(IDockableWindow window, params string[] ids)
        {
            lock (gate) { dockableWindows.Add(new KeyValuePair<string[], IDockableWindow>(ids ?? new string[0], window)); }
        }

        public static IList<IDockableWindow> DockableWindows
        {
            get { lock (gate) { return dockableWindows.ConvertAll(e => e.Value).ToArray(); } }
        }

        private static MxDocument Doc
        {
            get { lock (gate) { if (document == null) Reset(); return document; } }
        }

        /// <summary>"{guid}", a guid, a ProgID or a name, compared without case and braces.</summary>
        public static bool SameId(string a, string b)
        {
            if (a == null || b == null) return false;
            a = a.Trim(); b = b.Trim();
            Guid ga, gb;
            if (Guid.TryParse(a.Trim('{', '}'), out ga) && Guid.TryParse(b.Trim('{', '}'), out gb)) return ga == gb;
            return string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
        }

        private static T Find<T>(List<KeyValuePair<string[], T>> list, string id) where T : class
        {
            if (string.IsNullOrEmpty(id)) return null;
            lock (gate)
            {
                foreach (var e in list)
                    foreach (var k in e.Key)
                        if (SameId(k, id)) return e.Value;
            }
            return null;
        }

        // IApplication
        public string Caption { get { return caption; } set { caption = value; } }
        public string Name { get { return "Host"; } }
        public int hWnd { get { return MainWindowHandle; } }
        public IDocument Document { get { return Doc; } }
        /// <summary>The application's display: its focus screen is the active view's screen display.</summary>
        public ESRI.ArcGIS.Display.IAppDisplay Display { get { return new ESRI.ArcGIS.Display.AppDisplay(() => Doc.ActiveView == null ? null : Doc.ActiveView.ScreenDisplay); } }
        public IStatusBar StatusBar { get { return statusBar; } }
        public ICommandItem CurrentTool { get { return currentTool; } set { currentTool = value; } }
        public ITemplates Templates { get { return templates; } }

        public IExtension FindExtensionByCLSID(UID extensionCLSID)
        {
            if (extensionCLSID == null || extensionCLSID.Value == null) return null;
            return Find(extensions, extensionCLSID.Value.ToString());
        }

        public IExtension FindExtensionByName(string extensionName)
        {
            IExtension byName = null;
            lock (gate)
            {
                foreach (var e in extensions)
                {
                    string n = null;
                    try { n = e.Value.Name; } catch { }
                    if (string.Equals(n, extensionName, StringComparison.OrdinalIgnoreCase)) { byName = e.Value; break; }
                }
            }
            return byName ?? Find(extensions, extensionName);
        }

        public void Shutdown()
        {
            foreach (var e in Extensions)
            {
                try { e.Shutdown(); } catch { }
            }
            var h = ShutdownRequested; if (h != null) h(this, EventArgs.Empty);
        }

        // IDockableWindowManager
        public IDockableWindow GetDockableWindow(UID dockWindowID)
        {
            if (dockWindowID == null || dockWindowID.Value == null) return null;
            return Find(dockableWindows, dockWindowID.Value.ToString());
        }
    }
}
