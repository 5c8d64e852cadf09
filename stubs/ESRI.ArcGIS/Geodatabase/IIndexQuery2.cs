// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IIndexQuery2.
using System;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IIndexQuery2
    {
        void NearestFeature(IGeometry location, out int featureID, out double distance);
    }
}
