// Stand-in for the host's geoprocessing tool RemoveJoin (data management) of ESRI.ArcGIS.Geoprocessing.GeoProcessor.
using System;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>RemoveJoin (in_layer_or_view, join_name): removes the join of that table's name from the layer or
        /// view (every join where no name is given); a name it has no join of fails.</summary>
        private IGeoProcessorResult ToolRemoveJoin(string name, IVariantArray values)
        {
            object view = Named(values == null || values.Count < 1 ? null : values.Element(0));
            string join = Text(values, 1).Trim();
            lock (Joins)
            {
                if (!Joins.TryGetValue(view ?? "", out var list) || list.Count == 0) throw Failure(name, "The input " + Text(values, 0) + " has no join.");
                if (join.Length == 0) list.Clear();
                else if (list.RemoveAll(j => string.Equals(j.Name, join, StringComparison.OrdinalIgnoreCase)) == 0)
                    throw Failure(name, "The input " + Text(values, 0) + " has no join named " + join + ".");
            }
            return Done(name);
        }
    }
}
