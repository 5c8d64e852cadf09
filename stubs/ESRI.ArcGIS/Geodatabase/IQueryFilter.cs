// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IQueryFilter.
using System;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IQueryFilter
    {
        string WhereClause { get; set; }
        string SubFields { get; set; }
        void AddField(string subField);
        ISpatialReference get_OutputSpatialReference(string fieldName);
        void set_OutputSpatialReference(string fieldName, ISpatialReference spatialReference);
    }
}
