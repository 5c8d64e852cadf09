// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.NetworkLoader: keeps the network definition it is
// given; building a geometric network is not available here, so LoadNetwork refuses.
using System.Collections.Generic;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.NetworkAnalysis
{
    public class NetworkLoader : INetworkLoader2
    {
        private readonly List<string> classes = new List<string>();
        public string NetworkName { get; set; }
        public esriNetworkType NetworkType { get; set; }
        public IDatasetName FeatureDatasetName { get; set; }
        public double SnapTolerance { get; set; }
        public double MinSnapTolerance { get { return 0.0; } }
        public esriNetworkLoaderFeatureClassCheck CanUseFeatureClass(string featureClassName) { return esriNetworkLoaderFeatureClassCheck.esriNLFCCValid; }
        public void AddFeatureClass(string featureClassName, esriFeatureType featureType, object enabledValues, bool canChangeGeometry) { classes.Add(featureClassName); }
        public void LoadNetwork() { throw new COMException("Building a geometric network is not available."); }
    }
}
