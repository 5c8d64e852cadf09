// Stand-in for the host's geoprocessing tool AddField (data management) of ESRI.ArcGIS.Geoprocessing.GeoProcessor.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>AddField (in_table, field_name, field_type, precision, scale, length, alias, NULLABLE/NON_NULLABLE,
        /// REQUIRED, domain): the field added to the table of a path, view or layer; a field of that name already
        /// there stays, with a warning.</summary>
        private IGeoProcessorResult ToolAddField(string name, IVariantArray values)
        {
            var table = InputTable(name, values, 0);
            string field = Text(values, 1).Trim();
            if (field.Length == 0) throw Failure(name, "No field name is given.");
            if (table.FindField(field) >= 0)
            {
                var messages = new GPMessages();
                messages.AddWarning("The field " + field + " already exists.");
                messages.AddMessage("Succeeded (" + name + ").");
                returnMessages = messages;
                return new GeoProcessorResult(messages);
            }
            esriFieldType type;
            switch (Text(values, 2).Trim().ToUpperInvariant())
            {
                case "TEXT": type = esriFieldType.esriFieldTypeString; break;
                case "FLOAT": type = esriFieldType.esriFieldTypeSingle; break;
                case "DOUBLE": type = esriFieldType.esriFieldTypeDouble; break;
                case "SHORT": type = esriFieldType.esriFieldTypeSmallInteger; break;
                case "LONG": type = esriFieldType.esriFieldTypeInteger; break;
                case "DATE": type = esriFieldType.esriFieldTypeDate; break;
                case "GUID": type = esriFieldType.esriFieldTypeGUID; break;
                // The host's tool also accepts BLOB and RASTER field types; here those fail as not
                // valid.
                default: throw Failure(name, "The field type " + Text(values, 2) + " is not valid.");
            }
            Func<int, int> number = i => { int n; return int.TryParse(Text(values, i), out n) ? n : 0; };
            var f = new Field { Name = field, Type = type, Precision = number(3), Scale = number(4), Length = number(5) };
            if (f.Length == 0 && type == esriFieldType.esriFieldTypeString) f.Length = 255;
            if (Text(values, 6).Length > 0) f.AliasName = Text(values, 6);
            f.IsNullable = !string.Equals(Text(values, 7), "NON_NULLABLE", StringComparison.OrdinalIgnoreCase);
            f.Required = string.Equals(Text(values, 8), "REQUIRED", StringComparison.OrdinalIgnoreCase);
            // The domain given as the tenth value is ignored here, though the host's tool assigns
            // it to the new field.
            table.AddField(f);
            return Done(name);
        }
    }
}
