// Stand-in helper (no host type of its own): finds the class a COM ProgID names, for the parts' Type.GetTypeFromProgID calls (no COM here).
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.esriSystem
{
    public static class ProgIDLookup
    {
        /// <summary>The loaded class whose ProgId attribute or full name is progID; null when there is none.</summary>
        public static Type GetTypeFromProgID(string progID)
        {
            foreach (var a in AppDomain.CurrentDomain.GetAssemblies())
            {
                Type[] types;
                try { types = a.GetTypes(); } catch (System.Reflection.ReflectionTypeLoadException e) { types = e.Types; }
                foreach (Type t in types)
                {
                    if (t == null || !t.IsClass || t.IsAbstract) continue;
                    var p = (ProgIdAttribute)Attribute.GetCustomAttribute(t, typeof(ProgIdAttribute), false);
                    if ((p != null && string.Equals(p.Value, progID, StringComparison.OrdinalIgnoreCase)) || t.FullName == progID) return t;
                }
            }
            return null;
        }
    }
}
