// Stand-in for the host's ESRI.ArcGIS.ADF.BaseClasses.BaseTool: a command that also takes the mouse and keys in the map.
using System.Windows.Forms;
using ESRI.ArcGIS.SystemUI;

namespace ESRI.ArcGIS.ADF.BaseClasses
{
    /// <summary>
    /// Map tool with empty mouse and key handlers; Cursor is the cursor handle or 0, and Deactivate
    /// returns m_deactivate.
    /// </summary>
    public abstract class BaseTool : BaseCommand, ITool
    {
        protected Cursor m_cursor;
        protected bool m_deactivate = true;

        protected BaseTool() { }

        public virtual int Cursor
        {
            get
            {
                try { return m_cursor == null ? 0 : m_cursor.Handle.ToInt32(); }
                catch { return 0; }
            }
        }

        public virtual void OnMouseDown(int Button, int Shift, int X, int Y) { }
        public virtual void OnMouseMove(int Button, int Shift, int X, int Y) { }
        public virtual void OnMouseUp(int Button, int Shift, int X, int Y) { }
        public virtual void OnDblClick() { }
        public virtual void OnKeyDown(int keyCode, int Shift) { }
        public virtual void OnKeyUp(int keyCode, int Shift) { }
        public virtual bool OnContextMenu(int X, int Y) { return false; }
        public virtual void Refresh(int hDC) { }
        public virtual bool Deactivate() { return m_deactivate; }
    }
}
