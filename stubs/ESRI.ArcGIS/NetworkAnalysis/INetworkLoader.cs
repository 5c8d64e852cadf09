// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.INetworkLoader.
using System;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.NetworkAnalysis
{
    public interface INetworkLoader
    {
        string NetworkName { get; set; }
        esriNetworkType NetworkType { get; set; }
        IDatasetName FeatureDatasetName { get; set; }
        double SnapTolerance { get; set; }
        esriNetworkLoaderFeatureClassCheck CanUseFeatureClass(string featureClassName);
        void AddFeatureClass(string featureClassName, esriFeatureType featureType, object enabledValues, bool canChangeGeometry);
        void LoadNetwork();
    }
}
