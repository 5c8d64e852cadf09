// Stand-in for the host's geoprocessing tool Delete (data management) of ESRI.ArcGIS.Geoprocessing.GeoProcessor.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>Delete (in_data): a layer or view the tools made is let go (with its joins), its data stays; a
        /// dataset (a feature class, table, raster or workspace, or its catalog path) is deleted.</summary>
        private IGeoProcessorResult ToolDelete(string name, IVariantArray values)
        {
            object input = values == null || values.Count < 1 ? null : values.Element(0);
            object view = null;
            if (input is string s) lock (Views) if (Views.TryGetValue(s, out view)) Views.Remove(s);
            if (view != null) { lock (Joins) Joins.Remove(view); return Done(name); }
            var dataset = input as IDataset;
            if (dataset == null && input is string path && (path.Contains("\\") || path.Contains("/")))
                try { dataset = new GPUtilities().OpenDatasetFromLocation(path); } catch (Exception) { }
            if (dataset == null) throw Failure(name, "The input " + Text(values, 0) + " does not exist.");
            dataset.Delete();
            return Done(name);
        }
    }
}
