// Stand-in for the host's ESRI.ArcGIS.ADF.CATIDs.EditorExtensions component category: registrations are recorded in Registrations.
namespace ESRI.ArcGIS.ADF.CATIDs
{
    public static class EditorExtensions
    {
        public static void Register(string regKey) { Registrations.Register("EditorExtensions", regKey); }
        public static void Unregister(string regKey) { Registrations.Unregister("EditorExtensions", regKey); }
    }
}
