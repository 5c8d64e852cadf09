// Part of the stand-in's machinery, not a host type. Under Mono, a modal form whose dialog loop ends because the form
// was hidden (Hide()) or a DialogResult set raises its FormClosing/FormClosed events with CloseReason.UserClosing, as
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
            var harmony = new Harmony("ESRI.ArcGIS.ModalFormClosing");
            harmony.Patch(fire, new HarmonyMethod(typeof(ModalFormClosing).GetMethod(nameof(ReasonPrefix), BindingFlags.NonPublic | BindingFlags.Static)));
            var fireClosed = typeof(Form).GetMethod("FireClosedEvents", BindingFlags.Instance | BindingFlags.NonPublic, null, new[] { typeof(CloseReason) }, null);
            if (fireClosed != null) harmony.Patch(fireClosed, new HarmonyMethod(typeof(ModalFormClosing).GetMethod(nameof(ReasonPrefix), BindingFlags.NonPublic | BindingFlags.Static)));
            // Mono raises them from the DialogResult setter itself, while the form is still visible: marked here.
            var setResult = typeof(Form).GetProperty("DialogResult").GetSetMethod();
            harmony.Patch(setResult, prefix: new HarmonyMethod(typeof(ModalFormClosing).GetMethod(nameof(SettingResult), BindingFlags.NonPublic | BindingFlags.Static)),
                finalizer: new HarmonyMethod(typeof(ModalFormClosing).GetMethod(nameof(ResultSet), BindingFlags.NonPublic | BindingFlags.Static)));
        }

        [ThreadStatic] private static int settingResult;
        private static void SettingResult() { settingResult++; }
        private static void ResultSet() { settingResult--; }

        private static void ReasonPrefix(Form __instance, ref CloseReason __0)
        {
            if (__0 == CloseReason.UserClosing && __instance.Modal && (!__instance.Visible || settingResult > 0)) __0 = CloseReason.None;
        }
    }
}
