// Part of the host stand-in, not a host type: what COM does for the parts in the host, done for the stand-in's
// plain managed objects when this assembly loads (there is no COM here).
// - The parts release the host's objects with Marshal.ReleaseComObject/FinalReleaseComObject (about 2,700 calls),
//   which refuse an object that is not a COM object: releasing such an object becomes nothing, count 0.
// - The parts find the host's classes with Type.GetTypeFromProgID, which Mono doesn't implement: it answers the
//   loaded class whose ProgId attribute or full name fits (esriSystem.ProgIDLookup), as CreateObject does; so are
//   Type/Marshal.GetTypeFromCLSID (Mono answers __ComObject or refuses): the loaded class whose Guid attribute fits.
// - Visual Basic's CreateObject under Mono looks for the ProgID only in the assemblies beside the calling one and the
//   program: it answers first the loaded class whose ProgId attribute or full name fits, as GetTypeFromProgID does.
// - Some parts wait for a full collection with GC.WaitForFullGCComplete, which Mono doesn't implement: it answers
//   NotApplicable, as .NET does when no full-collection notification is registered.
using System.Runtime.InteropServices;
using HarmonyLib;

namespace System.Runtime.CompilerServices
{
    [AttributeUsage(AttributeTargets.Method, Inherited = false)]
    internal sealed class ModuleInitializerAttribute : Attribute { }
}

namespace ESRI.ArcGIS
{
    internal static class ComInterop
    {
        [System.Runtime.CompilerServices.ModuleInitializer]
        internal static void Install()
        {
            var harmony = new Harmony("ESRI.ArcGIS.ComInterop");
            var release = new HarmonyMethod(typeof(ComInterop).GetMethod(nameof(ReleasePrefix), System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static));
            harmony.Patch(typeof(Marshal).GetMethod(nameof(Marshal.ReleaseComObject)), release);
            harmony.Patch(typeof(Marshal).GetMethod(nameof(Marshal.FinalReleaseComObject)), release);
            var progId = new HarmonyMethod(typeof(ComInterop).GetMethod(nameof(ProgIdPrefix), System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static));
            foreach (var m in typeof(System.Type).GetMethods())
                if (m.Name == nameof(System.Type.GetTypeFromProgID)) harmony.Patch(m, progId);
            var clsid = new HarmonyMethod(typeof(ComInterop).GetMethod(nameof(ClsidPrefix), System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static));
            foreach (var m in typeof(System.Type).GetMethods())
                if (m.Name == nameof(System.Type.GetTypeFromCLSID)) harmony.Patch(m, clsid);
            harmony.Patch(typeof(Marshal).GetMethod(nameof(Marshal.GetTypeFromCLSID)), clsid);
            var vbProgId = System.Type.GetType("Microsoft.VisualBasic.OnMono, Microsoft.VisualBasic, Version=10.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a");
            var typeOfProgId = vbProgId == null ? null : vbProgId.GetMethod("TypeOfProgId", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static);
            if (typeOfProgId != null)
                harmony.Patch(typeOfProgId, new HarmonyMethod(typeof(ComInterop).GetMethod(nameof(LoadedProgIdPrefix), System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static)));
            var gcWait = new HarmonyMethod(typeof(ComInterop).GetMethod(nameof(GCWaitPrefix), System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static));
            foreach (var m in typeof(System.GC).GetMethods())
                if (m.Name == nameof(System.GC.WaitForFullGCComplete)) harmony.Patch(m, gcWait);
        }

        private static bool ReleasePrefix(object o, ref int __result)
        {
            if (o == null || Marshal.IsComObject(o)) return true;
            __result = 0;
            return false;
        }

        // A class the stand-in or a part declares with that CLSID (Guid attribute); else what Mono answers.
        private static bool ClsidPrefix(System.Guid __0, ref System.Type __result)
        {
            __result = esriSystem.ProgIDLookup.GetTypeFromCLSID(__0);
            return __result == null;
        }

        private static bool GCWaitPrefix(ref System.GCNotificationStatus __result)
        {
            __result = System.GCNotificationStatus.NotApplicable;
            return false;
        }

        // A loaded class first; else the run-time's own search beside the caller.
        private static bool LoadedProgIdPrefix(string progId, ref System.Type __result)
        {
            __result = esriSystem.ProgIDLookup.GetTypeFromProgID(progId);
            return __result == null;
        }

        private static bool ProgIdPrefix(string progID, ref System.Type __result)
        {
            __result = esriSystem.ProgIDLookup.GetTypeFromProgID(progID);
            return false;
        }
    }
}
