// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IFeatureWorkspace.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IFeatureWorkspace
    {
        IFeatureClass OpenFeatureClass(string name);
        ITable OpenTable(string name);
        IQueryDef CreateQueryDef();
        IFeatureDataset OpenFeatureDataset(string name);
        IRelationshipClass OpenRelationshipClass(string name);
        IFeatureClass CreateFeatureClass(string name, IFields fields, UID CLSID, UID EXTCLSID, esriFeatureType featureType, string shapeFieldName, string configKeyword);
        ITable CreateTable(string name, IFields fields, UID CLSID, UID EXTCLSID, string configKeyword);
        IFeatureDataset CreateFeatureDataset(string name, ISpatialReference spatialReference);
        string Category { get; }
    }
}
