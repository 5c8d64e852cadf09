// The start program's dockable window (IDockableWindow): made from the part's IDockableWindowDef on first use
// (OnCreate(application), then ChildHWND/UserData); shown as a tool window of its own (no docking here).
using System;
using System.Windows.Forms;
using ESRI.ArcGIS.Framework;

namespace Host
{
    public class DockableWindow : IDockableWindow
    {
        private readonly Type type;
        private IDockableWindowDef def;
        private Control content;
        private Form frame;
        private string caption;

        public DockableWindow(Type type) { this.type = type; }

        public Type Type { get { return type; } }
        public bool Made { get { return def != null; } }

        /// <summary>The part's definition, made and created (OnCreate) once.</summary>
        public IDockableWindowDef Definition
        {
            get
            {
                if (def == null)
                {
                    def = (IDockableWindowDef)Activator.CreateInstance(type);
                    def.OnCreate(new AppRef());
                }
                return def;
            }
        }

        public string Caption
        {
            get { return caption ?? Definition.Caption; }
            set { caption = value; if (frame != null) frame.Text = value; }
        }
        public string Name { get { return Definition.Name; } }
        public object UserData { get { return Definition.UserData; } }

        /// <summary>The control the definition hands over: its UserData when that is a control, else the control of ChildHWND.</summary>
        private Control Content
        {
            get
            {
                if (content == null || content.IsDisposed)
                {
                    content = Definition.UserData as Control;
                    if (content == null)
                    {
                        int h = Definition.ChildHWND;
                        if (h != 0) content = Control.FromHandle(new IntPtr(h));
                    }
                }
                return content;
            }
        }

        public bool IsVisible() { return frame != null && !frame.IsDisposed && frame.Visible; }

        public void Show(bool show)
        {
            if (!show) { if (frame != null && !frame.IsDisposed) frame.Hide(); return; }
            if (frame == null || frame.IsDisposed)
            {
                var c = Content;
                var form = c as Form;
                if (form != null) { frame = form; }
                else
                {
                    frame = new Form { Text = Caption, Width = 400, Height = 300, ShowInTaskbar = false, FormBorderStyle = FormBorderStyle.SizableToolWindow };
                    if (c != null) { c.Dock = DockStyle.Fill; frame.Controls.Add(c); }
                    frame.FormClosing += (s, e) => { if (e.CloseReason == CloseReason.UserClosing) { e.Cancel = true; frame.Hide(); } };
                }
            }
            frame.Show();
        }

        public void Dock(esriDockFlags dockFlags)
        {
            // Only the hide and show flags act here, and hide wins when both are set; a flag that
            // places the window, such as esriDockLeft or esriDockFloat, is ignored, while ArcMap
            // would dock the window there.
            if ((dockFlags & esriDockFlags.esriDockHide) != 0) Show(false);
            else if ((dockFlags & esriDockFlags.esriDockShow) != 0) Show(true);
        }
    }
}
