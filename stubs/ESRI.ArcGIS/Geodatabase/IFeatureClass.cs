// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IFeatureClass.
using System;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IFeatureClass : IObjectClass
    {
        esriGeometryType ShapeType { get; }
        esriFeatureType FeatureType { get; }
        string ShapeFieldName { get; }
        IField AreaField { get; }
        IField LengthField { get; }
        IFeatureDataset FeatureDataset { get; }
        int FeatureClassID { get; }
        IFeature CreateFeature();
        IFeature GetFeature(int ID);
        IFeatureCursor GetFeatures(object fids, bool recycling);
        IFeatureBuffer CreateFeatureBuffer();
        IFeatureCursor Search(IQueryFilter filter, bool recycling);
        IFeatureCursor Update(IQueryFilter filter, bool recycling);
        IFeatureCursor Insert(bool useBuffering);
        int FeatureCount(IQueryFilter queryFilter);
        ISelectionSet Select(IQueryFilter queryFilter, esriSelectionType selType, esriSelectionOption selOption, IWorkspace selectionContainer);
    }
}
