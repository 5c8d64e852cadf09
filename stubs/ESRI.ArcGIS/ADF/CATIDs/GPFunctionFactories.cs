// Stand-in for the host's ESRI.ArcGIS.ADF.CATIDs.GPFunctionFactories component category: registrations are recorded in Registrations.
namespace ESRI.ArcGIS.ADF.CATIDs
{
    public static class GPFunctionFactories
    {
        public static void Register(string regKey) { Registrations.Register("GPFunctionFactories", regKey); }
        public static void Unregister(string regKey) { Registrations.Unregister("GPFunctionFactories", regKey); }
    }
}
