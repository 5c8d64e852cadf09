// Stand-in for the host's type ESRI.ArcGIS.GeoAnalyst.FeatureClassDescriptor.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.GeoAnalyst
{
    /// <summary>A feature class (or a selection of it), a filter and a field given as input to an analysis operation.</summary>
    [ProgId("esriGeoAnalyst.FeatureClassDescriptor")]
    public class FeatureClassDescriptor : IFeatureClassDescriptor, IGeoDataset
    {
        public IFeatureClass FeatureClass { get; private set; }
        public ISelectionSet SelectionSet { get; private set; }
        public IQueryFilter QueryFilter { get; private set; }
        public string FieldName { get; private set; }
        public void Create(IFeatureClass featureClass, IQueryFilter queryFilter, string fieldName) { FeatureClass = featureClass; QueryFilter = queryFilter; FieldName = fieldName; }
        public void CreateFromSelectionSet(ISelectionSet selectionSet, IQueryFilter queryFilter, string fieldName)
        {
            SelectionSet = selectionSet; FeatureClass = selectionSet == null ? null : selectionSet.Target as IFeatureClass; QueryFilter = queryFilter; FieldName = fieldName;
        }
        public ISpatialReference SpatialReference { get { return FeatureClass is IGeoDataset g ? g.SpatialReference : null; } }
        public IEnvelope Extent { get { return FeatureClass is IGeoDataset g ? g.Extent : new Envelope(); } }
    }
}
