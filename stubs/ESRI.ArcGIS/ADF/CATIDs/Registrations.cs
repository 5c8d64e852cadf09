// Stand-in for the host's component category registry (what ESRI.ArcGIS.ADF.CATIDs.*.Register writes): it records, per category, the class ids registered.
using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.ADF.CATIDs
{
    /// <summary>Records the registrations made through the CATIDs classes; the start program reads them.</summary>
    public static class Registrations
    {
        private static readonly Dictionary<string, List<Guid>> byCategory = new Dictionary<string, List<Guid>>(StringComparer.OrdinalIgnoreCase);

        /// <summary>Takes "HKEY_CLASSES_ROOT\CLSID\{guid}", "{guid}" or a bare guid.</summary>
        public static Guid ParseKey(string regKey)
        {
            if (regKey == null) return Guid.Empty;
            string s = regKey.Trim();
            int slash = s.LastIndexOf('\\');
            if (slash >= 0) s = s.Substring(slash + 1);
            Guid g;
            return Guid.TryParse(s.Trim('{', '}'), out g) ? g : Guid.Empty;
        }

        public static void Register(string category, string regKey)
        {
            Guid g = ParseKey(regKey);
            if (g == Guid.Empty) return;
            lock (byCategory)
            {
                List<Guid> list;
                if (!byCategory.TryGetValue(category, out list)) byCategory[category] = list = new List<Guid>();
                if (!list.Contains(g)) list.Add(g);
            }
        }

        public static void Unregister(string category, string regKey)
        {
            Guid g = ParseKey(regKey);
            lock (byCategory)
            {
                List<Guid> list;
                if (byCategory.TryGetValue(category, out list)) list.Remove(g);
            }
        }

        /// <summary>The class ids registered in a category, in registration order.</summary>
        public static IList<Guid> Get(string category)
        {
            lock (byCategory)
            {
                List<Guid> list;
                return byCategory.TryGetValue(category, out list) ? list.ToArray() : new Guid[0];
            }
        }

        public static IList<string> Categories
        {
            get { lock (byCategory) { return new List<string>(byCategory.Keys).ToArray(); } }
        }
    }
}
