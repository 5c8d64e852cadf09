// The start program's command table (ICommandBars): one CommandItem per part class, found by ProgID, "{CLSID}" or name.
using System;
using System.Collections.Generic;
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

        public CommandItem FindItem(object identifier)
        {
            var uid = identifier as UID;
            string id = uid != null ? Convert.ToString(uid.Value) : Convert.ToString(identifier);
            var t = PartLoader.FindType(id);
            return t == null ? null : ItemOf(t);
        }
    }
}
