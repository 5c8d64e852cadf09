// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.QueryFilter.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>A where clause (SQL-like, evaluated by System.Data's expression engine), the subfields and an
    /// optional ORDER BY postfix.</summary>
    [ProgId("esriGeodatabase.QueryFilter")]
    [System.Runtime.InteropServices.Guid("FDFEBD95-ED75-11D0-9A95-080009EC734B")]
    public class QueryFilter : IQueryFilter2, IQueryFilterDefinition, ESRI.ArcGIS.esriSystem.IClone
    {
        private readonly Dictionary<string, ISpatialReference> outputSR = new Dictionary<string, ISpatialReference>(StringComparer.OrdinalIgnoreCase);
        public string WhereClause { get; set; } = "";
        public string SubFields { get; set; } = "*";
        public string PostfixClause { get; set; } = "";
        public void AddField(string subField)
        {
            if (string.IsNullOrEmpty(SubFields) || SubFields == "*") SubFields = subField;
            else SubFields += "," + subField;
        }
        public ISpatialReference get_OutputSpatialReference(string fieldName) { return outputSR.TryGetValue(fieldName ?? "", out var s) ? s : null; }
        public void set_OutputSpatialReference(string fieldName, ISpatialReference spatialReference) { outputSR[fieldName ?? ""] = spatialReference; }
        /// <summary>
        /// MemberwiseClone leaves the clone sharing the output spatial reference dictionary, so
        /// setting one on the clone changes the original too, while IClone.Clone in ArcObjects
        /// makes a separate copy.
        /// </summary>
        public ESRI.ArcGIS.esriSystem.IClone Clone() { return (ESRI.ArcGIS.esriSystem.IClone)MemberwiseClone(); }
        public void Assign(ESRI.ArcGIS.esriSystem.IClone src) { var q = (QueryFilter)src; WhereClause = q.WhereClause; SubFields = q.SubFields; PostfixClause = q.PostfixClause; }
        public bool IsEqual(ESRI.ArcGIS.esriSystem.IClone other) { return other is QueryFilter q && q.WhereClause == WhereClause && q.SubFields == SubFields; }
        public bool IsIdentical(ESRI.ArcGIS.esriSystem.IClone other) { return ReferenceEquals(this, other); }
    }
}
