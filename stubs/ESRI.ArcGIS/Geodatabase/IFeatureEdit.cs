// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IFeatureEdit.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IFeatureEdit
    {
        ISet Split(IGeometry geometry);
    }
}
