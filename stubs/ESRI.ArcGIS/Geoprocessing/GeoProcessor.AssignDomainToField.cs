// Stand-in for the host's geoprocessing tool AssignDomainToField (data management) of ESRI.ArcGIS.Geoprocessing.GeoProcessor.
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>AssignDomainToField (in_table, field_name, domain_name, subtype code): the domain of the table's
        /// workspace of that name becomes the field's domain (of the subtype where a code is given, as the table's
        /// ISubtypes keeps it).</summary>
        private IGeoProcessorResult ToolAssignDomainToField(string name, IVariantArray values)
        {
            var table = InputTable(name, values, 0);
            if (table is ESRI.ArcGIS.Carto.IFeatureLayer layer) table = (ITable)layer.FeatureClass;
            string field = Text(values, 1).Trim();
            int i = table.FindField(field);
            if (i < 0) throw Failure(name, "The field " + field + " does not exist.");
            var domain = (((IDataset)table).Workspace as IWorkspaceDomains)?.DomainByName(Text(values, 2).Trim());
            if (domain == null) throw Failure(name, "The domain " + Text(values, 2) + " does not exist in the workspace.");
            int code;
            if (int.TryParse(Text(values, 3), out code)) ((ISubtypes)table)[code, field] = domain;
            else ((Field)table.Fields.Field(i)).Domain = domain;
            return Done(name);
        }
    }
}
