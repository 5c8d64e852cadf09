// The start program: loads the built parts, registers them, creates the application and starts its extensions,
// then shows the main window, or answers from the command line:
//   --list                      what is registered, which extensions started, the geoprocessing functions
//   --run <ProgID|{CLSID}|name> clicks that command (OnCreate once, then OnClick when enabled)
//   --gp <tool name> <value>... runs a geoprocessing function of a registered factory ("#" keeps a default)
//   --add <path>                puts a layer (shapefile .shp, ESRI ASCII grid .asc) into the focus map first
//   --select <layer> <where>    then selects the features of that layer of the focus map that the where clause gives
//   --doc <path>                names the open document's file first (its side files lie beside it)
// In the command-line modes every modal dialog is recorded, closed and printed ("[dialog] title: text"); windows
// left open are named ("[window] title"), and the status bar's message is printed ("[status] text").
using System;
using System.Collections.Generic;
using System.Linq;
using ESRI.ArcGIS.ADF.CATIDs;

namespace Host
{
    public static class Program
    {
        [STAThread]
        public static int Main(string[] args)
        {
            bool list = false;
            string run = null, gp = null, doc = null;
            var gpValues = new List<string>();
            var adds = new List<string>();
            var selects = new List<KeyValuePair<string, string>>();
            for (int i = 0; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--list": list = true; break;
                    case "--run": if (++i < args.Length) run = args[i]; break;
                    case "--add": if (++i < args.Length) adds.Add(args[i]); break;
                    case "--select": if (i + 2 < args.Length) selects.Add(new KeyValuePair<string, string>(args[++i], args[++i])); break;
                    case "--doc": if (++i < args.Length) doc = args[i]; break;
                    case "--gp":
                        if (++i < args.Length) gp = args[i];
                        while (i + 1 < args.Length && !args[i + 1].StartsWith("--")) gpValues.Add(args[++i]);
                        break;
                    case "--help": case "-h": case "/?":
                        Console.WriteLine("Host [--doc <path>] [--add <path>]... [--select <layer> <where clause>]... [--list | --run <ProgID> | --gp <tool> <value>...]");
                        return 0;
                    default:
                        Console.Error.WriteLine("Unknown argument: " + args[i]);
                        return 2;
                }
            }
            bool commandLine = list || run != null || gp != null;

            System.Windows.Forms.Application.EnableVisualStyles();
            var watcher = commandLine ? new DialogWatcher() : null;
            if (watcher != null) watcher.DialogSeen += d => Console.WriteLine("[dialog] " + d.Title + ": " + d.Text);
            int rc = 0;
            try
            {
                var app = Session.Start();
                if (doc != null) Session.OpenDocument(doc);
                foreach (var a in adds)
                {
                    try { var l = LayerLoader.Add(app, a); if (commandLine) Console.WriteLine("[add] " + (l == null ? System.IO.Path.GetFileNameWithoutExtension(a) : l.Name)); }
                    catch (Exception ex) { Console.Error.WriteLine("[add] " + a + ": " + Session.Inner(ex).Message); rc = 1; }
                }
                foreach (var sel in selects)
                {
                    try { int n = Select(app, sel.Key, sel.Value); if (commandLine) Console.WriteLine("[select] " + sel.Key + ": " + n); }
                    catch (Exception ex) { Console.Error.WriteLine("[select] " + sel.Key + ": " + Session.Inner(ex).Message); rc = 1; }
                }
                if (!commandLine)
                {
                    System.Windows.Forms.Application.Run(new MainForm());
                    return rc;
                }
                if (list) List();
                if (run != null) rc = Math.Max(rc, Run(run));
                if (gp != null) rc = Math.Max(rc, Gp(gp, gpValues));
                foreach (var f in System.Windows.Forms.Application.OpenForms.Cast<System.Windows.Forms.Form>().Where(f => f.Visible).ToArray())
                    Console.WriteLine("[window] " + f.Text);
                var message = new ESRI.ArcGIS.Framework.AppRef().StatusBar[0];
                if (!string.IsNullOrEmpty(message)) Console.WriteLine("[status] " + message);
                Session.Stop();
            }
            finally
            {
                if (watcher != null) watcher.Dispose();
            }
            return rc;
        }

        /// <summary>Selects the features of the focus map's layer that the where clause gives (a new selection); gives their count.</summary>
        private static int Select(ESRI.ArcGIS.Framework.IApplication app, string layerName, string where)
        {
            var map = ((ESRI.ArcGIS.ArcMapUI.IMxDocument)app.Document).FocusMap;
            for (int i = 0; i < map.LayerCount; i++)
            {
                if (!(map.Layer(i) is ESRI.ArcGIS.Carto.IFeatureSelection selection) || !string.Equals(map.Layer(i).Name, layerName, StringComparison.OrdinalIgnoreCase)) continue;
                selection.SelectFeatures(new ESRI.ArcGIS.Geodatabase.QueryFilter { WhereClause = where }, ESRI.ArcGIS.Carto.esriSelectionResultEnum.esriSelectionResultNew, false);
                return selection.SelectionSet.Count;
            }
            throw new ArgumentException("No feature layer " + layerName + " in the map.");
        }

        private static void List()
        {
            Console.WriteLine("Parts loaded: " + PartLoader.Parts.Count);
            foreach (var a in PartLoader.Parts) Console.WriteLine("  " + a.GetName().Name + "  (" + a.Location + ")");
            foreach (var p in PartLoader.Problems) Console.WriteLine("  problem: " + p);
            foreach (var cat in Registrations.Categories.OrderBy(c => c, StringComparer.Ordinal))
            {
                var types = PartLoader.Category(cat);
                Console.WriteLine("Registered " + cat + ": " + types.Count);
                foreach (var t in types) Console.WriteLine("  " + (PartLoader.ProgIdOf(t) ?? t.FullName) + Describe(cat, t));
            }
            Console.WriteLine("Extensions started: " + Session.Started.Count);
            foreach (var s in Session.Started) Console.WriteLine("  " + s);
            foreach (var s in Session.Failed) Console.WriteLine("  failed: " + s);
            var fns = Geoprocessor.ListFunctions();
            if (fns.Count > 0)
            {
                Console.WriteLine("Geoprocessing functions: " + fns.Count);
                foreach (var f in fns) Console.WriteLine("  " + f);
            }
        }

        private static string Describe(string category, Type t)
        {
            if (category != "MxCommands") return "";
            try
            {
                var item = Session.Commands.ItemOf(t);
                return "  [" + item.Category + "] " + item.Caption;
            }
            catch (Exception ex) { return "  (" + Session.Inner(ex).Message + ")"; }
        }

        private static int Run(string id)
        {
            var item = Session.Commands.FindItem(id);
            if (item == null) { Console.WriteLine("[run] No command " + id + "."); return 1; }
            try
            {
                ShowToolbarsOf(item.Type);
                if (!item.Click()) { Console.WriteLine("[run] " + id + " is not enabled."); return 1; }
                Console.WriteLine("[run] " + id + " clicked.");
                return 0;
            }
            catch (Exception ex)
            {
                Console.WriteLine("[run] " + id + " failed: " + Session.Inner(ex));
                return 1;
            }
        }

        /// <summary>As the host shows the registered toolbars that hold the command: their controls (IToolControl items,
        /// such as a list on the toolbar) are made with their windows.</summary>
        private static void ShowToolbarsOf(Type command)
        {
            foreach (var t in PartLoader.Category("MxCommandBars"))
            {
                ESRI.ArcGIS.SystemUI.IToolBarDef bar;
                try { bar = Activator.CreateInstance(t) as ESRI.ArcGIS.SystemUI.IToolBarDef; } catch { continue; }
                if (bar == null) continue;
                if (bar is ESRI.ArcGIS.ADF.BaseClasses.BaseToolbar toolbar) toolbar.OnCreate(new ESRI.ArcGIS.Framework.AppRef());
                var types = new List<Type>();
                for (int i = 0; i < bar.ItemCount; i++)
                {
                    var def = new ItemDef();
                    try { bar.GetItemInfo(i, def); } catch { continue; }
                    var it = PartLoader.FindType(def.ID);
                    if (it != null) types.Add(it);
                }
                if (!types.Contains(command)) continue;
                foreach (var it in types)
                {
                    var item = Session.Commands.ItemOf(it);
                    if (!(item.Command is ESRI.ArcGIS.SystemUI.IToolControl control)) continue;
                    item.EnsureCreated();
                    int window = control.hWnd;
                }
            }
        }

        private static int Gp(string tool, IList<string> values)
        {
            try
            {
                var messages = Geoprocessor.Run(tool, values, Console.WriteLine);
                if (messages == null) return 1;
                return messages.MaxSeverity == ESRI.ArcGIS.Geodatabase.esriGPMessageSeverity.esriGPMessageSeverityError ? 1 : 0;
            }
            catch (Exception ex)
            {
                Console.WriteLine("[gp] " + tool + " failed: " + Session.Inner(ex));
                return 1;
            }
        }
    }
}
