// Stand-in for the host's ESRI.ArcGIS.GeoprocessingUI.ArcToolbox: finds a tool as "Name_alias" (or "Name") among the
// functions of the registered geoprocessing function factories (the alias is the factory's Alias).
using System;
using System.Linq;
using ESRI.ArcGIS.ADF.CATIDs;
using ESRI.ArcGIS.Geoprocessing;

namespace ESRI.ArcGIS.GeoprocessingUI
{
    public class ArcToolbox : IArcToolbox
    {
        /// <summary>The tool, or null when no registered factory offers it.</summary>
        public IGPTool GetToolbyNameString(string Name)
        {
            if (string.IsNullOrEmpty(Name)) return null;
            int us = Name.LastIndexOf('_');
            string tool = us > 0 ? Name.Substring(0, us) : Name;
            string alias = us > 0 ? Name.Substring(us + 1) : null;
            foreach (Guid g in Registrations.Get("GPFunctionFactories"))
            {
                Type t = AppDomain.CurrentDomain.GetAssemblies().SelectMany(TypesOf).FirstOrDefault(x => x.IsClass && x.GUID == g);
                var factory = t == null ? null : Activator.CreateInstance(t) as IGPFunctionFactory;
                if (factory == null) continue;
                if (alias != null && !string.Equals(factory.Alias, alias, StringComparison.OrdinalIgnoreCase)) continue;
                IGPFunction fn = null;
                try { fn = factory.GetFunction(NameIn(factory, tool)); } catch (Exception) { }
                if (fn != null) return new GPFunctionTool(fn, fn.Name, factory);
            }
            return null;
        }

        /// <summary>The factory's own spelling of a tool name (tool names are matched without regard to case).</summary>
        private static string NameIn(IGPFunctionFactory factory, string tool)
        {
            var names = factory.GetFunctionNames();
            if (names == null) return tool;
            names.Reset();
            for (var n = names.Next(); n != null; n = names.Next())
                if (string.Equals(n.Name, tool, StringComparison.OrdinalIgnoreCase)) return n.Name;
            return tool;
        }

        private static Type[] TypesOf(System.Reflection.Assembly a)
        {
            try { return a.GetTypes(); } catch (System.Reflection.ReflectionTypeLoadException e) { return e.Types.Where(x => x != null).ToArray(); }
        }
    }
}
