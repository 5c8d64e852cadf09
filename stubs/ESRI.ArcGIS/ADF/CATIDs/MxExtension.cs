// Stand-in for the host's ESRI.ArcGIS.ADF.CATIDs.MxExtension component category: registrations are recorded in Registrations.
namespace ESRI.ArcGIS.ADF.CATIDs
{
    public static class MxExtension
    {
        public static void Register(string regKey) { Registrations.Register("MxExtension", regKey); }
        public static void Unregister(string regKey) { Registrations.Unregister("MxExtension", regKey); }
    }
}
