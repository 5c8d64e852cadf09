// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.INetworkFeature.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface INetworkFeature : IFeature
    {
        IGeometricNetwork GeometricNetwork { get; }
        void Connect();
    }
}
