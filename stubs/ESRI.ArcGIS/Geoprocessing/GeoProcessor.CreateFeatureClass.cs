// Stand-in for the host's geoprocessing tool CreateFeatureClass (data management) of
// ESRI.ArcGIS.Geoprocessing.GeoProcessor.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>CreateFeatureClass (out_path, out_name, geometry_type POINT/MULTIPOINT/POLYLINE/POLYGON, template,
        /// has_m, has_z ENABLED/DISABLED/SAME_AS_TEMPLATE, spatial_reference): a new empty feature class with the
        /// template's fields where one is named (else a shapefile's Id field).</summary>
        private IGeoProcessorResult ToolCreateFeatureClass(string name, IVariantArray values)
        {
            ITable template = null;
            if (Text(values, 3).Length > 0) template = InputTable(name, values, 3);
            var templateDef = template == null || ShapeField(template) < 0 ? null : template.Fields.Field(ShapeField(template)).GeometryDef;
            esriGeometryType type;
            switch (Text(values, 2).Trim().ToUpperInvariant())
            {
                case "POINT": type = esriGeometryType.esriGeometryPoint; break;
                case "MULTIPOINT": type = esriGeometryType.esriGeometryMultipoint; break;
                case "POLYLINE": type = esriGeometryType.esriGeometryPolyline; break;
                case "POLYGON": case "": type = templateDef != null && Text(values, 2).Trim().Length == 0 ? templateDef.GeometryType : esriGeometryType.esriGeometryPolygon; break;
                default: throw Failure(name, "The geometry type " + Text(values, 2) + " is not valid.");
            }
            Func<string, bool, bool> flag = (v, same) => string.Equals(v, "ENABLED", StringComparison.OrdinalIgnoreCase) || (string.Equals(v, "SAME_AS_TEMPLATE", StringComparison.OrdinalIgnoreCase) && same);
            // A spatial reference given as text (a name, code or .prj path, which the host tool
            // accepts) counts as none in this stub, and the template's reference is taken instead.
            var sr = values.Count > 6 ? values.Element(6) as ISpatialReference : null;
            var def = new GeometryDef
            {
                GeometryType = type,
                HasM = flag(Text(values, 4), templateDef != null && templateDef.HasM),
                HasZ = flag(Text(values, 5), templateDef != null && templateDef.HasZ),
                SpatialReference = sr ?? templateDef?.SpatialReference,
            };
            string outName;
            var ws = OutputWorkspace(name, values, 0, out outName, true);
            var fields = new Fields();
            fields.AddField(new Field { Name = "Shape", Type = esriFieldType.esriFieldTypeGeometry, GeometryDef = def });
            if (template != null)
            {
                for (int i = 0; i < template.Fields.FieldCount; i++)
                {
                    var f = template.Fields.Field(i);
                    if (f.Type != esriFieldType.esriFieldTypeOID && f.Type != esriFieldType.esriFieldTypeGeometry) fields.AddField((IField)((IClone)f).Clone());
                }
            }
            else if (!((Workspace)ws).IsGdb) fields.AddField(new Field { Name = "Id", Type = esriFieldType.esriFieldTypeInteger, Length = 6 });
            // The configuration keyword and spatial grid arguments, from the eighth on, are
            // ignored in this stub; the host tool takes them.
            ws.CreateFeatureClass(outName, fields, null, null, esriFeatureType.esriFTSimple, "Shape", "");
            return Done(name);
        }
    }
}
