// Stand-in for the host's geoprocessing tool DeleteFeatures (data management) of ESRI.ArcGIS.Geoprocessing.GeoProcessor.
using System.Collections.Generic;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>DeleteFeatures (in_features): deletes the features of a feature class, layer or view (its selected
        /// ones where it has a selection; a view's those its where clause selects).</summary>
        private IGeoProcessorResult ToolDeleteFeatures(string name, IVariantArray values)
        {
            object view = Named(values == null || values.Count < 1 ? null : values.Element(0));
            var table = view as ITable ?? TableOf(view);
            if (table == null) throw Failure(name, "The input " + Text(values, 0) + " does not exist.");
            var ids = new List<int>();
            var c = view is ESRI.ArcGIS.Carto.IFeatureLayer layer ? Selected(layer) : table.Search(null, false);
            for (var r = c.NextRow(); r != null; r = c.NextRow()) ids.Add(r.OID);
            var owner = (Table)((object)(view as ESRI.ArcGIS.Carto.IFeatureLayer)?.FeatureClass ?? (view is TableView tv ? tv.Table : table));
            foreach (var id in ids) owner.DeleteRecord(id);
            return Done(name, ids.Count + " features deleted.");
        }
    }
}
