// Stand-in for the host's ESRI.ArcGIS.ADF.CATIDs.MxCommands component category: registrations are recorded in Registrations.
namespace ESRI.ArcGIS.ADF.CATIDs
{
    public static class MxCommands
    {
        public static void Register(string regKey) { Registrations.Register("MxCommands", regKey); }
        public static void Unregister(string regKey) { Registrations.Unregister("MxCommands", regKey); }
    }
}
