// Stand-in for the host's ESRI.ArcGIS.ADF.BaseClasses.BaseToolbar: a toolbar definition built with AddItem/BeginGroup.
using System.Collections.Generic;
using ESRI.ArcGIS.SystemUI;

namespace ESRI.ArcGIS.ADF.BaseClasses
{
    public abstract class BaseToolbar : IToolBarDef
    {
        private readonly List<KeyValuePair<string, bool>> items = new List<KeyValuePair<string, bool>>();
        private bool groupNext;
        protected string m_barCaption;
        protected string m_barID;

        protected BaseToolbar() { }

        /// <summary>Adds a command or menu by ProgID, "{CLSID}" or full type name.</summary>
        public void AddItem(string itemID)
        {
            items.Add(new KeyValuePair<string, bool>(itemID, groupNext));
            groupNext = false;
        }

        /// <summary>The next item added starts a new group (a separator before it).</summary>
        public void BeginGroup() { groupNext = true; }

        public virtual string Caption { get { return m_barCaption ?? GetType().Name; } }
        public virtual string Name { get { return m_barID ?? GetType().FullName; } }
        public virtual int ItemCount { get { return items.Count; } }

        public virtual void GetItemInfo(int pos, IItemDef itemDef)
        {
            if (pos < 0 || pos >= items.Count || itemDef == null) return;
            itemDef.ID = items[pos].Key;
            itemDef.Group = items[pos].Value;
        }

        /// <summary>Called by the host with the application when the toolbar is made.</summary>
        public virtual void OnCreate(object hook) { }
    }
}
