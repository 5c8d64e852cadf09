// Part of the stand-in's machinery, not a host type. The parts open databases through System.Data.OleDb. Under Mono
// every OleDb member throws NotImplementedException, the finalizer too, which ends the whole process once the
// garbage collector meets a half-made connection or command. There is no OLE DB provider on this machine either, so
// when this assembly loads under Mono, OleDbConnection and OleDbCommand behave as .NET's do where no provider is
// registered: a connection keeps its string, stays Closed and refuses Open; a command on it refuses to execute.
using System;
using System.Data;
using System.Data.OleDb;
using System.Reflection;
using System.Runtime.CompilerServices;
using HarmonyLib;

namespace ESRI.ArcGIS
{
    internal static class OleDbWithoutProvider
    {
        private static readonly ConditionalWeakTable<object, string> texts = new ConditionalWeakTable<object, string>();
        private static readonly ConditionalWeakTable<object, OleDbConnection> connections = new ConditionalWeakTable<object, OleDbConnection>();

        [ModuleInitializer]
        internal static void Install()
        {
            if (Type.GetType("Mono.Runtime") == null) return;

            var h = new Harmony("ESRI.ArcGIS.OleDbWithoutProvider");
            const BindingFlags all = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;
            // A member that cannot be patched keeps Mono's behaviour; the rest are still patched.
            Action<Func<MethodBase>, string> patch = (m, name) =>
            {
                try { h.Patch(m(), new HarmonyMethod(typeof(OleDbWithoutProvider).GetMethod(name, BindingFlags.NonPublic | BindingFlags.Static))); }
                catch (Exception) { }
            };
            var conn = typeof(OleDbConnection);
            patch(() => conn.GetConstructor(Type.EmptyTypes), nameof(NewConnection));
            patch(() => conn.GetConstructor(new[] { typeof(string) }), nameof(ConnectionCtor));
            patch(() => conn.GetProperty("ConnectionString").GetGetMethod(), nameof(GetText));
            patch(() => conn.GetProperty("ConnectionString").GetSetMethod(), nameof(SetText));
            patch(() => conn.GetProperty("State").GetGetMethod(), nameof(Closed));
            patch(() => conn.GetMethod("Open", Type.EmptyTypes), nameof(Open));
            patch(() => conn.GetMethod("Close", Type.EmptyTypes), nameof(Skip));
            patch(() => conn.GetMethod("Dispose", all, null, new[] { typeof(bool) }, null), nameof(Skip));
            var cmd = typeof(OleDbCommand);
            patch(() => cmd.GetConstructor(Type.EmptyTypes), nameof(NewCommand));
            patch(() => cmd.GetConstructor(new[] { typeof(string) }), nameof(CommandCtor1));
            patch(() => cmd.GetConstructor(new[] { typeof(string), conn }), nameof(CommandCtor2));
            patch(() => cmd.GetProperty("CommandText").GetGetMethod(), nameof(GetText));
            patch(() => cmd.GetProperty("CommandText").GetSetMethod(), nameof(SetText));
            patch(() => cmd.GetProperty("CommandTimeout").GetSetMethod(), nameof(Skip));
            patch(() => cmd.GetProperty("Connection", conn).GetGetMethod(), nameof(GetConnection));
            patch(() => cmd.GetProperty("Connection", conn).GetSetMethod(), nameof(SetConnection));
            patch(() => cmd.GetMethod("ExecuteNonQuery", Type.EmptyTypes), nameof(Execute));
            patch(() => cmd.GetMethod("ExecuteScalar", Type.EmptyTypes), nameof(Execute));
            patch(() => cmd.GetMethod("ExecuteReader", Type.EmptyTypes), nameof(Execute));
            patch(() => cmd.GetMethod("ExecuteReader", new[] { typeof(CommandBehavior) }), nameof(Execute));
            patch(() => cmd.GetMethod("Dispose", all, null, new[] { typeof(bool) }, null), nameof(Skip));
            patch(() => typeof(System.ComponentModel.Component).GetMethod("Finalize", all), nameof(Finalizing));
        }

        private static bool Skip() { return false; }
        /// <summary>A connection or command is never finalized (Mono's finalizer calls its throwing Dispose); other components are.</summary>
        private static bool Finalizing(object __instance) { return !(__instance is OleDbConnection || __instance is OleDbCommand); }
        // The objects made here are never finalized: Mono's finalizer would call its throwing Dispose.
        private static bool NewConnection(object __instance) { GC.SuppressFinalize(__instance); return false; }
        private static bool NewCommand(object __instance) { GC.SuppressFinalize(__instance); return true; }
        private static void Set(object o, string s) { GC.SuppressFinalize(o); texts.Remove(o); texts.Add(o, s ?? ""); }
        private static bool ConnectionCtor(object __instance, string connectionString) { Set(__instance, connectionString); return false; }
        private static bool CommandCtor1(object __instance, string cmdText) { Set(__instance, cmdText); return false; }
        private static bool CommandCtor2(object __instance, string cmdText, OleDbConnection connection) { Set(__instance, cmdText); SetConnection(__instance, connection); return false; }
        private static bool GetText(object __instance, ref string __result) { string s; __result = texts.TryGetValue(__instance, out s) ? s : ""; return false; }
        private static bool SetText(object __instance, string value) { Set(__instance, value); return false; }
        private static bool Closed(ref ConnectionState __result) { __result = ConnectionState.Closed; return false; }
        private static bool GetConnection(object __instance, ref OleDbConnection __result) { connections.TryGetValue(__instance, out __result); return false; }
        private static bool SetConnection(object __instance, OleDbConnection value) { connections.Remove(__instance); if (value != null) connections.Add(__instance, value); return false; }

        /// <summary>What .NET says when the connection string is empty, names no provider, or names one not installed.</summary>
        private static bool Open(object __instance)
        {
            string s; texts.TryGetValue(__instance, out s);
            if (string.IsNullOrWhiteSpace(s)) throw new InvalidOperationException("The ConnectionString property has not been initialized.");
            foreach (var part in s.Split(';'))
            {
                int eq = part.IndexOf('=');
                if (eq > 0 && part.Substring(0, eq).Trim().Equals("Provider", StringComparison.OrdinalIgnoreCase))
                    throw new InvalidOperationException("The '" + part.Substring(eq + 1).Trim() + "' provider is not registered on the local machine.");
            }
            throw new ArgumentException("An OLE DB Provider was not specified in the ConnectionString.  An example would be, 'Provider=SQLOLEDB;'.");
        }

        private static bool Execute(MethodBase __originalMethod)
        {
            throw new InvalidOperationException(__originalMethod.Name + " requires an open and available Connection. The connection's current state is closed.");
        }
    }
}
