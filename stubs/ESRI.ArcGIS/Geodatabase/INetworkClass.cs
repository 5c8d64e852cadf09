// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.INetworkClass.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface INetworkClass
    {
        IGeometricNetwork GeometricNetwork { get; }
    }
}
