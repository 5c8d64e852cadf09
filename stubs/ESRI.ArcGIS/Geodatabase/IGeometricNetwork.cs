// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IGeometricNetwork.
using System;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGeometricNetwork
    {
        INetwork Network { get; }
        IEnumFeatureClass ClassesByType(esriFeatureType featureType);
        int EdgeElement(IPoint location);
        int JunctionElement(IPoint location);
        INetworkFeature NetworkFeature(object elementDescription);
    }
}
