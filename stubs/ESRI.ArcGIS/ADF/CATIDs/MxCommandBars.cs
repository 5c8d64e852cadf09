// Stand-in for the host's ESRI.ArcGIS.ADF.CATIDs.MxCommandBars component category: registrations are recorded in Registrations.
namespace ESRI.ArcGIS.ADF.CATIDs
{
    public static class MxCommandBars
    {
        public static void Register(string regKey) { Registrations.Register("MxCommandBars", regKey); }
        public static void Unregister(string regKey) { Registrations.Unregister("MxCommandBars", regKey); }
    }
}
