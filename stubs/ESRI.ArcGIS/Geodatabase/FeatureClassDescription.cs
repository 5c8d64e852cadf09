// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.FeatureClassDescription.
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>The fields every new simple feature class needs: OBJECTID and a polygon SHAPE field.</summary>
    [ProgId("esriGeodatabase.FeatureClassDescription")]
    public class FeatureClassDescription : IFeatureClassDescription
    {
        public string ShapeFieldName { get { return "SHAPE"; } }
        /// <summary>A new set on each read, as the host hands out a fresh copy.</summary>
        public IFields RequiredFields
        {
            get
            {
                var f = new Fields();
                f.AddField(new Field { Name = "OBJECTID", Type = esriFieldType.esriFieldTypeOID, IsNullable = false, Required = true, Editable = false });
                f.AddField(new Field { Name = ShapeFieldName, Type = esriFieldType.esriFieldTypeGeometry, Required = true, GeometryDef = new GeometryDef() });
                return f;
            }
        }
    }
}
