// Stand-in for the host's ESRI.ArcGIS.ADF.CATIDs.MxDockableWindows component category: registrations are recorded in Registrations.
namespace ESRI.ArcGIS.ADF.CATIDs
{
    public static class MxDockableWindows
    {
        public static void Register(string regKey) { Registrations.Register("MxDockableWindows", regKey); }
        public static void Unregister(string regKey) { Registrations.Unregister("MxDockableWindows", regKey); }
    }
}
