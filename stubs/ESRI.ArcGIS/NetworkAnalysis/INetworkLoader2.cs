// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.INetworkLoader2.
using System;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.NetworkAnalysis
{
    public interface INetworkLoader2 : INetworkLoader
    {
        double MinSnapTolerance { get; }
    }
}
