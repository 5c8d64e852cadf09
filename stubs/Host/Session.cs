// The start program's session: loads and registers the parts, creates the application (document, focus map,
// command table), starts the registered extensions and the editor (which starts its own extensions), and keeps
// the dockable windows for the application to hand out. Tests may use it: Session.Start() returns the application.
using System;
using System.Collections.Generic;
using System.Linq;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Framework;

namespace Host
{
    public static class Session
    {
        private static readonly List<string> started = new List<string>();
        private static readonly List<string> failed = new List<string>();

        public static AppRef Application { get; private set; }
        public static CommandBars Commands { get; private set; }
        public static ESRI.ArcGIS.Editor.Editor Editor { get; private set; }
        public static IList<DockableWindow> DockableWindows { get; private set; }

        /// <summary>"Name (type)" of each extension started, editor extensions marked.</summary>
        public static IList<string> Started { get { return started.AsReadOnly(); } }
        /// <summary>"type: message" of each extension that failed to start.</summary>
        public static IList<string> Failed { get { return failed.AsReadOnly(); } }

        public static MxDocument Document { get { return (MxDocument)Application.Document; } }

        /// <summary>Loads the parts (found from root, default: walking up from the program's folder) and starts the application.</summary>
        public static AppRef Start(string root = null)
        {
            PartLoader.LoadAndRegister(root);
            // As the installed host, its install folder and version in the registry (the parts read them to find the
            // host's files and to tell its releases apart). The version is that of the host the parts are built for:
            // 008 runs the Python that host release 10.5 installs (its path in DerivedParamOp.vb, WshParam.vb, ...).
            using (var key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ESRI\ArcGIS"))
            {
                key.SetValue("InstallDir", AppDomain.CurrentDomain.BaseDirectory);
                key.SetValue("RealVersion", "10.5");
            }
            started.Clear();
            failed.Clear();
            AppRef.Reset();
            Application = new AppRef();
            Commands = new CommandBars();
            Document.CommandBars = Commands;

            foreach (var t in PartLoader.Category("MxExtension"))
            {
                try
                {
                    var ext = Activator.CreateInstance(t) as IExtension;
                    if (ext == null) { failed.Add(t.FullName + ": not an extension"); continue; }
                    object init = Application;
                    ext.Startup(ref init);
                    AppRef.AddExtension(ext, PartLoader.IdsOf(t));
                    started.Add(ext.Name + " (" + t.FullName + ")");
                }
                catch (Exception ex) { failed.Add(t.FullName + ": " + Inner(ex).Message); }
            }

            Editor = new ESRI.ArcGIS.Editor.Editor();
            var editorIds = new List<string> { ESRI.ArcGIS.Editor.Editor.ExtensionName, "esriEditor.Editor", "esriCore.Editor" };
            editorIds.AddRange(PartLoader.IdsOf(typeof(ESRI.ArcGIS.Editor.Editor)));
            AppRef.AddExtension(Editor, editorIds.ToArray());
            try
            {
                object init = Application;
                Editor.Startup(ref init);
            }
            catch (Exception ex) { failed.Add("editor: " + Inner(ex).Message); }
            started.Add(Editor.Name + " (" + typeof(ESRI.ArcGIS.Editor.Editor).FullName + ")");
            foreach (var e in Editor.Extensions)
                started.Add(e.Name + " (" + e.GetType().FullName + ", editor extension)");

            // The application's toolbox extension: its toolbox holds the functions of the registered factories.
            var toolbox = new ESRI.ArcGIS.GeoprocessingUI.ArcToolboxExtension();
            AppRef.AddExtension(toolbox, "esriGeoprocessingUI.ArcToolboxExtension", ESRI.ArcGIS.GeoprocessingUI.ArcToolboxExtension.ExtensionName);
            started.Add(toolbox.Name + " (" + toolbox.GetType().FullName + ")");

            // The geoprocessor the parts create runs the functions of the registered factories.
            ESRI.ArcGIS.Geoprocessing.GeoProcessor.FunctionTools = Geoprocessor.Execute;

            // The application's utility network analysis extension (no licence; it holds no network until one is added).
            var network = new ESRI.ArcGIS.EditorExt.UtilityNetworkAnalysisExt();
            AppRef.AddExtension(network, "esriEditorExt.UtilityNetworkAnalysisExt", ESRI.ArcGIS.EditorExt.UtilityNetworkAnalysisExt.ExtensionName);
            started.Add(network.Name + " (" + network.GetType().FullName + ")");

            var windows = new List<DockableWindow>();
            foreach (var t in PartLoader.Category("MxDockableWindows"))
            {
                var w = new DockableWindow(t);
                windows.Add(w);
                AppRef.AddDockableWindow(w, PartLoader.IdsOf(t));
            }
            DockableWindows = windows.AsReadOnly();

            Document.FireNewDocument();
            return Application;
        }

        private static readonly Dictionary<string, List<object>> saved = new Dictionary<string, List<object>>(StringComparer.OrdinalIgnoreCase);

        /// <summary>Opens a document by its file's name (the file is not read): each extension that persists (IPersistVariant)
        /// loads what it saved with this document in this program (nothing the first time - its side files lie beside the
        /// document), then listeners hear OpenDocument.</summary>
        public static void OpenDocument(string path)
        {
            AppRef.SetDocumentPath(path);
            foreach (var e in AppRef.Extensions.OfType<IPersistVariant>())
            {
                List<object> values;
                if (!saved.TryGetValue(Key(path, e), out values)) values = new List<object>();
                e.Load(new VariantStream(new List<object>(values)));
            }
            Document.FireOpenDocument();
        }

        /// <summary>Saves the document under its file's name: each extension that persists writes its values (kept by the program).</summary>
        public static void SaveDocument(string path)
        {
            AppRef.SetDocumentPath(path);
            foreach (var e in AppRef.Extensions.OfType<IPersistVariant>())
            {
                var stream = new VariantStream();
                e.Save(stream);
                saved[Key(path, e)] = stream.Values;
            }
        }

        /// <summary>The open document's file, null when the document was never named.</summary>
        public static string DocumentPath
        {
            get { var t = Application.Templates; return t.Count > 1 ? t.Item(t.Count - 1) : null; }
        }

        private static string Key(string path, object extension)
        {
            return System.IO.Path.GetFullPath(path) + "|" + extension.GetType().FullName;
        }

        /// <summary>Shuts the extensions down (the editor's with it).</summary>
        public static void Stop()
        {
            if (Application != null) Application.Shutdown();
        }

        public static Exception Inner(Exception ex)
        {
            while (ex is System.Reflection.TargetInvocationException && ex.InnerException != null) ex = ex.InnerException;
            return ex;
        }
    }
}
