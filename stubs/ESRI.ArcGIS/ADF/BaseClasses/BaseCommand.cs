// Stand-in for the host's ESRI.ArcGIS.ADF.BaseClasses.BaseCommand: a command's base; the subclass fills the m_ fields.
using System.Drawing;
using ESRI.ArcGIS.SystemUI;

namespace ESRI.ArcGIS.ADF.BaseClasses
{
    public abstract class BaseCommand : ICommand
    {
        protected Bitmap m_bitmap;
        protected string m_caption;
        protected string m_category;
        protected bool m_checked;
        protected bool m_enabled = true;
        protected string m_helpFile;
        protected int m_helpID;
        protected string m_message;
        protected string m_name;
        protected string m_toolTip;

        protected BaseCommand() { }

        /// <summary>No images here: 0 stands for "no bitmap".</summary>
        public virtual int Bitmap { get { return 0; } }
        public virtual string Caption { get { return m_caption; } }
        public virtual string Category { get { return m_category; } }
        public virtual bool Checked { get { return m_checked; } }
        public virtual bool Enabled { get { return m_enabled; } }
        public virtual int HelpContextID { get { return m_helpID; } }
        public virtual string HelpFile { get { return m_helpFile; } }
        public virtual string Message { get { return m_message; } }
        public virtual string Name { get { return m_name; } }
        public virtual string Tooltip { get { return m_toolTip; } }

        /// <summary>
        /// The ADF class declares OnCreate abstract, so every subclass must override it; here it is
        /// an empty virtual method.
        /// </summary>
        public virtual void OnCreate(object hook) { }
        public virtual void OnClick() { }
    }
}
