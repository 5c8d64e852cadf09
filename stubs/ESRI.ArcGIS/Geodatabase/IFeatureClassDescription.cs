// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IFeatureClassDescription.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IFeatureClassDescription
    {
        IFields RequiredFields { get; }
        string ShapeFieldName { get; }
    }
}
