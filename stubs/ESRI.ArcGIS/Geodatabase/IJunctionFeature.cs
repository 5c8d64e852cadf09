// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IJunctionFeature.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IJunctionFeature
    {
        IGeometricNetwork GeometricNetwork { get; }
        esriNetworkFeatureAncillaryRole NetworkAncillaryRole { get; }
    }
}
