// Stand-in for the host's type ESRI.ArcGIS.EditorExt.UtilityNetworkAnalysisExt: the application's utility network
// analysis extension (an extension object of the host, no licence): it keeps the geometric networks added to it and
// the current one; the folder workspaces of the stand-in build none, so it starts with none.
using System.Collections.Generic;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.EditorExt
{
    public class UtilityNetworkAnalysisExt : IExtension, INetworkAnalysisExt, IUtilityNetworkAnalysisExt
    {
        public const string ExtensionName = "Utility Network Analyst";
        private readonly List<IGeometricNetwork> networks = new List<IGeometricNetwork>();
        private readonly List<IFeatureLayer> layers = new List<IFeatureLayer>();
        private IGeometricNetwork current;

        public string Name { get { return ExtensionName; } }
        public void Startup(ref object initializationData) { }
        public void Shutdown() { networks.Clear(); layers.Clear(); current = null; }

        public IGeometricNetwork CurrentNetwork
        {
            get { return current; }
            set { if (value != null && !networks.Contains(value)) networks.Add(value); current = value; }
        }
        public int NetworkCount { get { return networks.Count; } }
        public void AddNetwork(IGeometricNetwork network)
        {
            if (network == null || networks.Contains(network)) return;
            networks.Add(network);
            if (current == null) current = network;
        }
        public int FeatureLayerCount { get { return layers.Count; } }
        public IFeatureLayer FeatureLayer(int index) { return layers[index]; }
    }
}
