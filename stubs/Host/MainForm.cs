// The start program's main window: a menu of the registered toolbars and menus (their own items) and of the
// commands by category, the dockable windows, the layers of the focus map, a map area whose clicks go to the
// current tool, and the status bar's message.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using ESRI.ArcGIS.ADF.BaseClasses;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.SystemUI;

namespace Host
{
    public class MainForm : Form
    {
        private readonly MenuStrip menu = new MenuStrip();
        private readonly ListBox layers = new ListBox { Dock = DockStyle.Left, Width = 200, IntegralHeight = false };
        /// <summary>
        /// The map area draws none of the focus map's layers, unlike ArcMap's map display; it only
        /// holds a label and passes its mouse events to the current tool.
        /// </summary>
        private readonly Panel mapArea = new Panel { Dock = DockStyle.Fill, BackColor = Color.White, BorderStyle = BorderStyle.Fixed3D };
        private readonly StatusStrip status = new StatusStrip();
        private readonly ToolStripStatusLabel statusText = new ToolStripStatusLabel { Spring = true, TextAlign = ContentAlignment.MiddleLeft };
        private readonly ToolStripStatusLabel toolText = new ToolStripStatusLabel();
        private readonly List<KeyValuePair<ToolStripMenuItem, CommandItem>> commandItems = new List<KeyValuePair<ToolStripMenuItem, CommandItem>>();

        public MainForm()
        {
            Text = "Host - " + new AppRef().Document.Title;
            Width = 1000; Height = 700;
            status.Items.Add(statusText);
            status.Items.Add(toolText);
            Controls.Add(mapArea);
            Controls.Add(new Splitter { Dock = DockStyle.Left });
            Controls.Add(layers);
            Controls.Add(status);
            Controls.Add(menu);
            MainMenuStrip = menu;
            mapArea.Controls.Add(new Label { Text = "Map", AutoSize = true, ForeColor = Color.Gray, Location = new Point(8, 8) });
            mapArea.MouseDown += (s, e) => { pressedAt = e.Location; try { ToTool(t => t.OnMouseDown(ButtonsOf(e), Shift(), e.X, e.Y)); } finally { pressedAt = null; } };
            mapArea.MouseUp += (s, e) => ToTool(t => t.OnMouseUp(ButtonsOf(e), Shift(), e.X, e.Y));
            mapArea.MouseMove += (s, e) => ToTool(t => t.OnMouseMove(ButtonsOf(e), Shift(), e.X, e.Y));
            mapArea.DoubleClick += (s, e) => ToTool(t => t.OnDblClick());
            ESRI.ArcGIS.Display.RubberLine.Track = TrackLine;
            BuildMenu();
            var bar = new AppRef().StatusBar as ESRI.ArcGIS.Framework.StatusBar;
            if (bar != null) bar.Changed += (s, e) => { if (!IsDisposed) { statusText.Text = bar[0]; } };
            Shown += (s, e) => { AppRef.MainWindowHandle = Handle.ToInt32(); RefreshLayers(); };
            AppRef.ShutdownRequested += (s, e) => { if (!IsDisposed) Close(); };
            FormClosed += (s, e) => Session.Stop();
        }

        private void BuildMenu()
        {
            var file = new ToolStripMenuItem("&File");
            file.DropDownItems.Add("&Open...", null, (s, e) => OpenOrSave(true));
            file.DropDownItems.Add("&Save", null, (s, e) => { if (Session.DocumentPath == null) OpenOrSave(false); else Guard(() => Session.SaveDocument(Session.DocumentPath)); });
            file.DropDownItems.Add("Save &As...", null, (s, e) => OpenOrSave(false));
            file.DropDownItems.Add(new ToolStripSeparator());
            file.DropDownItems.Add("&Add Data...", null, (s, e) => AddData());
            file.DropDownItems.Add(new ToolStripSeparator());
            file.DropDownItems.Add("E&xit", null, (s, e) => Close());
            menu.Items.Add(file);

            var bars = new ToolStripMenuItem("&Toolbars");
            foreach (var t in PartLoader.Category("MxCommandBars"))
            {
                try { bars.DropDownItems.Add(BarMenu(Activator.CreateInstance(t), 0)); }
                catch (Exception ex) { bars.DropDownItems.Add(new ToolStripMenuItem(t.Name + " (" + Session.Inner(ex).Message + ")") { Enabled = false }); }
            }
            if (bars.DropDownItems.Count == 0) bars.DropDownItems.Add(new ToolStripMenuItem("(none registered)") { Enabled = false });
            menu.Items.Add(bars);

            var commands = new ToolStripMenuItem("&Commands");
            var byCategory = new SortedDictionary<string, ToolStripMenuItem>(StringComparer.OrdinalIgnoreCase);
            foreach (var t in PartLoader.Category("MxCommands"))
            {
                CommandItem item;
                try { item = Session.Commands.ItemOf(t); var unused = item.Command; }
                catch (Exception ex) { commands.DropDownItems.Add(new ToolStripMenuItem(t.Name + " (" + Session.Inner(ex).Message + ")") { Enabled = false }); continue; }
                var cat = string.IsNullOrEmpty(item.Category) ? "(no category)" : item.Category;
                ToolStripMenuItem sub;
                if (!byCategory.TryGetValue(cat, out sub)) byCategory[cat] = sub = new ToolStripMenuItem(cat);
                sub.DropDownItems.Add(CommandMenu(item));
            }
            foreach (var sub in byCategory.Values) { commands.DropDownItems.Add(sub); sub.DropDownOpening += (s, e) => UpdateEnabled(); }
            if (commands.DropDownItems.Count == 0) commands.DropDownItems.Add(new ToolStripMenuItem("(none registered)") { Enabled = false });
            menu.Items.Add(commands);

            var windows = new ToolStripMenuItem("&Windows");
            foreach (var w in Session.DockableWindows)
            {
                var dw = w;
                windows.DropDownItems.Add(dw.Type.Name, null, (s, e) => Guard(() => dw.Show(true)));
            }
            if (windows.DropDownItems.Count == 0) windows.DropDownItems.Add(new ToolStripMenuItem("(none registered)") { Enabled = false });
            menu.Items.Add(windows);

            var extensions = new ToolStripMenuItem("&Extensions");
            foreach (var s in Session.Started) extensions.DropDownItems.Add(new ToolStripMenuItem(s) { Enabled = false });
            foreach (var s in Session.Failed) extensions.DropDownItems.Add(new ToolStripMenuItem("failed: " + s) { Enabled = false });
            menu.Items.Add(extensions);

            bars.DropDownOpening += (s, e) => UpdateEnabled();
        }

        /// <summary>A toolbar or menu definition as a menu of its items; an item that is itself a menu opens as a submenu.</summary>
        private ToolStripMenuItem BarMenu(object bar, int depth)
        {
            var toolbar = bar as BaseToolbar;
            if (toolbar != null) toolbar.OnCreate(new AppRef());
            string caption; int count; Action<int, IItemDef> info;
            var tb = bar as IToolBarDef;
            var md = bar as IMenuDef;
            if (tb != null) { caption = tb.Caption; count = tb.ItemCount; info = tb.GetItemInfo; }
            else if (md != null) { caption = md.Caption; count = md.ItemCount; info = md.GetItemInfo; }
            else return new ToolStripMenuItem(bar.GetType().Name + " (no toolbar or menu definition)") { Enabled = false };

            var result = new ToolStripMenuItem(caption ?? bar.GetType().Name);
            for (int i = 0; i < count; i++)
            {
                var def = new ItemDef();
                try { info(i, def); } catch { continue; }
                if (def.Group && result.DropDownItems.Count > 0) result.DropDownItems.Add(new ToolStripSeparator());
                var t = PartLoader.FindType(def.ID);
                if (t == null) { result.DropDownItems.Add(new ToolStripMenuItem(def.ID + " (not found)") { Enabled = false }); continue; }
                if (typeof(IMenuDef).IsAssignableFrom(t) && depth < 5)
                {
                    try { result.DropDownItems.Add(BarMenu(Activator.CreateInstance(t), depth + 1)); }
                    catch (Exception ex) { result.DropDownItems.Add(new ToolStripMenuItem(def.ID + " (" + Session.Inner(ex).Message + ")") { Enabled = false }); }
                    continue;
                }
                try { result.DropDownItems.Add(CommandMenu(Session.Commands.ItemOf(t))); }
                catch (Exception ex) { result.DropDownItems.Add(new ToolStripMenuItem(def.ID + " (" + Session.Inner(ex).Message + ")") { Enabled = false }); }
            }
            result.DropDownOpening += (s, e) => UpdateEnabled();
            return result;
        }

        private ToolStripMenuItem CommandMenu(CommandItem item)
        {
            var mi = new ToolStripMenuItem((item.Caption ?? item.Type.Name).Replace("&&", "&")) { ToolTipText = item.Message };
            mi.Click += (s, e) => ClickItem(item);
            commandItems.Add(new KeyValuePair<ToolStripMenuItem, CommandItem>(mi, item));
            return mi;
        }

        /// <summary>
        /// The commands' Enabled and Checked are read only here, when one of these menus opens, not
        /// kept up to date continually as ArcMap's command bars are; a command that has not been
        /// created yet is shown unchecked unless it is the current tool.
        /// </summary>
        private void UpdateEnabled()
        {
            foreach (var p in commandItems)
            {
                p.Key.Enabled = p.Value.Enabled;
                var tool = new AppRef().CurrentTool;
                p.Key.Checked = ReferenceEquals(tool, p.Value) || (p.Value.Created && SafeChecked(p.Value));
            }
        }

        private static bool SafeChecked(CommandItem item)
        {
            try { var c = item.AsCommand; return c != null && c.Checked; } catch { return false; }
        }

        private void ClickItem(CommandItem item)
        {
            Guard(() =>
            {
                if (!item.Click()) statusText.Text = item.Caption + " is not enabled.";
                var tool = new AppRef().CurrentTool as CommandItem;
                toolText.Text = tool == null ? "" : "Tool: " + tool.Caption;
            });
            RefreshLayers();
        }

        private Point? pressedAt;
        private bool tracking;

        /// <summary>
        /// The host's rubber line, for a tool that tracks one from its press on the map area: the press and each release
        /// away from the last vertex are the line's vertices, a double-click ends it (meanwhile the map area's events go
        /// to the tracking, not to the tool). Nothing when not asked from a press on the map area or with one vertex.
        /// </summary>
        private ESRI.ArcGIS.Geometry.IPolyline TrackLine(ESRI.ArcGIS.Display.IScreenDisplay display)
        {
            if (pressedAt == null || tracking) return null;
            var vertices = new List<Point> { pressedAt.Value };
            bool done = false;
            MouseEventHandler up = (s, e) => { if (vertices[vertices.Count - 1] != e.Location) vertices.Add(e.Location); };
            EventHandler dbl = (s, e) => done = true;
            mapArea.MouseUp += up; mapArea.DoubleClick += dbl; tracking = true;
            try { while (!done && !IsDisposed) { Application.DoEvents(); System.Threading.Thread.Sleep(10); } }
            finally { mapArea.MouseUp -= up; mapArea.DoubleClick -= dbl; tracking = false; }
            if (IsDisposed || vertices.Count < 2) return null;
            var line = new ESRI.ArcGIS.Geometry.Polyline();
            object missing = Type.Missing;
            foreach (var v in vertices) ((ESRI.ArcGIS.Geometry.IPointCollection)line).AddPoint(display.DisplayTransformation.ToMapPoint(v.X, v.Y), ref missing, ref missing);
            return line;
        }

        private void ToTool(Action<ITool> call)
        {
            if (tracking) return;
            var item = new AppRef().CurrentTool as CommandItem;
            var tool = item == null ? null : item.Command as ITool;
            if (tool != null) Guard(() => call(tool));
        }

        private static int ButtonsOf(MouseEventArgs e)
        {
            return (e.Button.HasFlag(MouseButtons.Left) ? 1 : 0) | (e.Button.HasFlag(MouseButtons.Right) ? 2 : 0) | (e.Button.HasFlag(MouseButtons.Middle) ? 4 : 0);
        }

        private static int Shift()
        {
            var k = Control.ModifierKeys;
            return (k.HasFlag(Keys.Shift) ? 1 : 0) | (k.HasFlag(Keys.Control) ? 2 : 0) | (k.HasFlag(Keys.Alt) ? 4 : 0);
        }

        private void AddData()
        {
            using (var dlg = new OpenFileDialog { Filter = "Shapefiles and ASCII grids (*.shp;*.asc)|*.shp;*.asc|All files (*.*)|*.*", Multiselect = true })
            {
                if (dlg.ShowDialog(this) != DialogResult.OK) return;
                foreach (var f in dlg.FileNames) Guard(() => LayerLoader.Add(new AppRef(), f));
            }
            RefreshLayers();
        }

        /// <summary>Names the document's file: open lets the extensions load what they saved with it, save lets them save.</summary>
        private void OpenOrSave(bool open)
        {
            using (FileDialog dlg = open ? (FileDialog)new OpenFileDialog() : new SaveFileDialog())
            {
                dlg.Filter = "Map documents (*.mxd)|*.mxd|All files (*.*)|*.*";
                if (dlg.ShowDialog(this) != DialogResult.OK) return;
                if (open) Guard(() => Session.OpenDocument(dlg.FileName));
                else Guard(() => Session.SaveDocument(dlg.FileName));
            }
            RefreshLayers();
        }

        private void RefreshLayers()
        {
            layers.Items.Clear();
            var map = ((ESRI.ArcGIS.ArcMapUI.IMxDocument)new AppRef().Document).FocusMap;
            layers.Items.Add(map.Name);
            for (int i = 0; i < map.LayerCount; i++)
            {
                ILayer l = map.Layer(i);
                layers.Items.Add("   " + (l == null ? "?" : l.Name));
            }
            Text = "Host - " + new AppRef().Document.Title;
        }

        private void Guard(Action a)
        {
            try { a(); }
            catch (Exception ex) { MessageBox.Show(this, Session.Inner(ex).ToString(), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error); }
        }
    }
}
