// Part of the host stand-in, not a host type. In the host every object of its API is a COM object, and the parts
// release them with Marshal.ReleaseComObject/FinalReleaseComObject (about 2,700 calls). The stand-in's objects are
// plain managed objects, which those calls refuse ("must be a COM object"). When this assembly loads, releasing an
// object that is not a COM object becomes what releasing the host's object is to the caller: nothing, count 0.
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using HarmonyLib;

namespace System.Runtime.CompilerServices
{
    [AttributeUsage(AttributeTargets.Method, Inherited = false)]
    internal sealed class ModuleInitializerAttribute : Attribute { }
}

namespace ESRI.ArcGIS
{
    internal static class ComRelease
    {
        [ModuleInitializer]
        internal static void Install()
        {
            var harmony = new Harmony("ESRI.ArcGIS.ComRelease");
            var prefix = new HarmonyMethod(typeof(ComRelease).GetMethod(nameof(ReleasePrefix), System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static));
            harmony.Patch(typeof(Marshal).GetMethod(nameof(Marshal.ReleaseComObject)), prefix);
            harmony.Patch(typeof(Marshal).GetMethod(nameof(Marshal.FinalReleaseComObject)), prefix);
        }

        private static bool ReleasePrefix(object o, ref int __result)
        {
            if (o == null || Marshal.IsComObject(o)) return true;
            __result = 0;
            return false;
        }
    }
}
