// The start program's command table (ICommandBars): one CommandItem per part class (or host command of the stand-in), found by ProgID, "{CLSID}" or name.
using System;
using System.Collections.Generic;
using System.Linq;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Framework;

namespace Host
{
    public class CommandBars : ICommandBars
    {
        private readonly Dictionary<Type, CommandItem> items = new Dictionary<Type, CommandItem>();

        /// <summary>The item of a class (made once).</summary>
        public CommandItem ItemOf(Type t)
        {
            CommandItem item;
            if (!items.TryGetValue(t, out item)) items[t] = item = new CommandItem(t);
            return item;
        }

        /// <summary>identifier: a UID or a string ("{CLSID}", ProgID or full name).</summary>
        public ICommandItem Find(object identifier, bool noRecurse, bool noCreate)
        {
            return FindItem(identifier);
        }

        /// <summary>A shortcut menu made by a part: keeps the items added to it (no menu pops up here).</summary>
        public ICommandBar Create(string Name, ESRI.ArcGIS.SystemUI.esriCmdBarType barType) { return new ShortcutBar(this); }

        private class ShortcutBar : ICommandBar
        {
            private readonly CommandBars bars;
            public readonly List<ICommandItem> Items = new List<ICommandItem>();
            public ShortcutBar(CommandBars bars) { this.bars = bars; }
            public ICommandItem Add(UID Uid, object index = null) { var item = bars.FindItem(Uid); Items.Add(item); return item; }
            public ICommandItem Popup(int X = 0, int Y = 0) { return null; }
            public ICommandItem Find(object identifier, bool noRecurse = false) { var item = bars.FindItem(identifier); return Items.Contains(item) ? item : null; }
        }

        public CommandItem FindItem(object identifier)
        {
            var uid = identifier as UID;
            string id = uid != null ? Convert.ToString(uid.Value) : Convert.ToString(identifier);
            // the parts' commands, else the host's own that the stand-in has (by ProgID)
            var t = PartLoader.FindType(id) ?? typeof(ESRI.ArcGIS.SystemUI.ICommand).Assembly.GetTypes().FirstOrDefault(h => typeof(ESRI.ArcGIS.SystemUI.ICommand).IsAssignableFrom(h) && string.Equals(PartLoader.ProgIdOf(h), id, StringComparison.OrdinalIgnoreCase));
            return t == null ? null : ItemOf(t);
        }
    }
}
