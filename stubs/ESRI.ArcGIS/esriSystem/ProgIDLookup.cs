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
            // First the loaded classes; then, as COM's registry would, the assemblies that lie beside loaded ones.
            return Find(progID, AppDomain.CurrentDomain.GetAssemblies()) ?? Find(progID, Beside());
        }

        /// <summary>The loaded class whose Guid attribute is clsid; null when there is none.</summary>
        public static Type GetTypeFromCLSID(Guid clsid)
        {
            foreach (var a in AppDomain.CurrentDomain.GetAssemblies())
            {
                Type[] types;
                try { types = a.GetTypes(); } catch (System.Reflection.ReflectionTypeLoadException e) { types = e.Types; }
                foreach (Type t in types)
                    if (t != null && t.IsClass && !t.IsAbstract && !t.IsImport && Attribute.IsDefined(t, typeof(GuidAttribute), false) && t.GUID == clsid) return t;
            }
            return null;
        }

        private static System.Collections.Generic.IEnumerable<System.Reflection.Assembly> Beside()
        {
            var loaded = new System.Collections.Generic.HashSet<string>(StringComparer.OrdinalIgnoreCase);
            var folders = new System.Collections.Generic.HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (var a in AppDomain.CurrentDomain.GetAssemblies())
            {
                if (a.IsDynamic || string.IsNullOrEmpty(a.Location)) continue;
                loaded.Add(System.IO.Path.GetFileName(a.Location));
                folders.Add(System.IO.Path.GetDirectoryName(a.Location));
            }
            foreach (var folder in folders)
                foreach (var file in System.IO.Directory.GetFiles(folder, "*.dll"))
                {
                    if (!loaded.Add(System.IO.Path.GetFileName(file))) continue;
                    System.Reflection.Assembly a = null;
                    try { a = System.Reflection.Assembly.LoadFrom(file); } catch (Exception) { }
                    if (a != null) yield return a;
                }
        }

        private static Type Find(string progID, System.Collections.Generic.IEnumerable<System.Reflection.Assembly> assemblies)
        {
            foreach (var a in assemblies)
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
