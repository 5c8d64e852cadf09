// Part of the stand-in's machinery, not a host type. Under Mono, a modal form whose dialog loop ends because the form
// was hidden (Hide(), or a DialogResult set) raises its FormClosing/FormClosed events with CloseReason.UserClosing, as
// if the user had closed it; .NET raises them with CloseReason.None there and keeps UserClosing for a close by the
// user (the close box, Close()), when the form is still visible. The parts' forms hide themselves on OK and take a
// UserClosing close as a cancel, so when this assembly loads under Mono those late closing events get .NET's reason.
using System;
using System.Reflection;
using System.Windows.Forms;
using HarmonyLib;

namespace ESRI.ArcGIS
{
    internal static class ModalFormClosing
    {
        [System.Runtime.CompilerServices.ModuleInitializer]
        internal static void Install()
        {
            if (Type.GetType("Mono.Runtime") == null) return;
            var fire = typeof(Form).GetMethod("FireClosingEvents", BindingFlags.Instance | BindingFlags.NonPublic,
                null, new[] { typeof(CloseReason), typeof(bool) }, null);
            if (fire == null) return;
            new Harmony("ESRI.ArcGIS.ModalFormClosing").Patch(fire,
                new HarmonyMethod(typeof(ModalFormClosing).GetMethod(nameof(ReasonPrefix), BindingFlags.NonPublic | BindingFlags.Static)));
        }

        private static void ReasonPrefix(Form __instance, ref CloseReason __0)
        {
            if (__0 == CloseReason.UserClosing && __instance.Modal && !__instance.Visible) __0 = CloseReason.None;
        }
    }
}
