// Stand-in for the host's type ESRI.ArcGIS.DataSourcesOleDB.OLEDBWorkspaceFactory: opens the folder that the
// CONNECTSTRING property's "Data Source" names (no OLE DB provider is used here).
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.DataSourcesOleDB
{
    [ProgId("esriDataSourcesOleDB.OLEDBWorkspaceFactory")]
    public class OLEDBWorkspaceFactory : WorkspaceFactoryBase
    {
        public override string ProgID { get { return "esriDataSourcesOleDB.OLEDBWorkspaceFactory"; } }
        public override esriWorkspaceType WorkspaceType { get { return esriWorkspaceType.esriRemoteDatabaseWorkspace; } }
        public override string GetWorkspaceDescription(bool plural) { return plural ? "OLE DB Connections" : "OLE DB Connection"; }
        public override IWorkspace Open(IPropertySet connectionProperties, int hWnd)
        {
            string connect = "";
            try { connect = Convert.ToString(connectionProperties.GetProperty("CONNECTSTRING")); } catch (COMException) { }
            foreach (var part in connect.Split(';'))
            {
                int eq = part.IndexOf('=');
                if (eq > 0 && part.Substring(0, eq).Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase))
                {
                    // Every key in the connection string except Data Source, such as a provider or
                    // credentials, is dropped, unlike ArcObjects, which hands the whole string to
                    // the OLE DB provider.
                    var props = new PropertySet();
                    props.SetProperty("DATABASE", part.Substring(eq + 1).Trim());
                    return base.Open(props, hWnd);
                }
            }
            return base.Open(connectionProperties, hWnd);
        }
    }
}
