// Stand-in for the host's type ESRI.ArcGIS.GeoAnalyst.IFeatureClassDescriptor.
using System;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.GeoAnalyst
{
    public interface IFeatureClassDescriptor
    {
        void Create(IFeatureClass featureClass, IQueryFilter queryFilter, string fieldName);
        void CreateFromSelectionSet(ISelectionSet selectionSet, IQueryFilter queryFilter, string fieldName);
        ISelectionSet SelectionSet { get; }
        IFeatureClass FeatureClass { get; }
        IQueryFilter QueryFilter { get; }
        string FieldName { get; }
    }
}
