// Stand-in for the host's geoprocessing tool SelectLayerByLocation (data management) of ESRI.ArcGIS.Geoprocessing.GeoProcessor.
using System;
using System.Collections.Generic;
using System.Linq;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using NtsGeometry = NetTopologySuite.Geometries.Geometry;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>SelectLayerByLocation (in_layer, INTERSECT/CONTAINS/WITHIN/ARE_IDENTICAL_TO/CROSSED_BY_THE_OUTLINE_OF, select_features,
        /// search distance (INTERSECT: within it), NEW_SELECTION/SUBSET_SELECTION): the layer's features in that relation to one of the
        /// select features (their selected ones where they have a selection) become its selection (SUBSET_SELECTION: those
        /// of them already selected). CROSSED_BY_THE_OUTLINE_OF: lines (a polygon's outline) crossing.</summary>
        private IGeoProcessorResult ToolSelectLayerByLocation(string name, IVariantArray values)
        {
            var layer = Named(values == null || values.Count < 1 ? null : values.Element(0)) as ESRI.ArcGIS.Carto.IFeatureLayer;
            if (layer == null || layer.FeatureClass == null) throw Failure(name, "The input " + Text(values, 0) + " is not a layer.");
            object by = Named(values.Count > 2 ? values.Element(2) : null);
            var byCursor = by is ESRI.ArcGIS.Carto.IFeatureLayer bl ? Selected(bl) : TableOf(by)?.Search(null, false);
            if (byCursor == null) throw Failure(name, "The selecting features " + Text(values, 2) + " do not exist.");
            // The select features; of a layer with joins, those its KEEP_COMMON joins keep.
            IEnumerable<IRow> cursorRows() { for (var r = byCursor.NextRow(); r != null; r = byCursor.NextRow()) yield return r; }
            var byRows = JoinsOf(by).Count > 0 ? Records(by, false).Select(x => x.Key) : cursorRows();
            var shapes = new List<NtsGeometry>();
            foreach (var r in byRows)
                if (r is IFeature f && f.Shape != null && !f.Shape.IsEmpty) shapes.Add(ESRI.ArcGIS.Geometry.Nts.ToNts(f.Shape));
            Func<NtsGeometry, NtsGeometry> outline = g => g.Dimension == NetTopologySuite.Geometries.Dimension.Surface ? g.Boundary : g;
            Func<NtsGeometry, NtsGeometry, bool> test;
            double d = SearchDistance(Text(values, 3), (layer.FeatureClass as IGeoDataset)?.SpatialReference);
            switch (Text(values, 1).Trim().ToUpperInvariant())
            {
                case "": case "INTERSECT": test = (a, b) => d > 0 ? a.IsWithinDistance(b, d) : a.Intersects(b); break;
                case "CONTAINS": test = (a, b) => a.Covers(b); break;
                case "WITHIN": test = (a, b) => a.CoveredBy(b); break;
                case "ARE_IDENTICAL_TO": test = (a, b) => a.EqualsTopologically(b); break;
                case "CROSSED_BY_THE_OUTLINE_OF": test = (a, b) => outline(a).Crosses(outline(b)); break;
                default: throw Failure(name, "The relationship " + Text(values, 1) + " is not valid here.");
            }
            var found = new List<int>();
            var all = layer is LayerView lv ? lv.All(null) : ((ITable)layer.FeatureClass).Search(null, false);
            for (var r = all.NextRow(); r != null; r = all.NextRow())
                if (r is IFeature f && f.Shape != null && !f.Shape.IsEmpty && shapes.Any(s => test(ESRI.ArcGIS.Geometry.Nts.ToNts(f.Shape), s))) found.Add(r.OID);
            var old = new HashSet<int>(((SelectionSet)((ESRI.ArcGIS.Carto.IFeatureSelection)layer).SelectionSet).Ids);
            IEnumerable<int> ids;
            switch (Text(values, 4).Trim().ToUpperInvariant())
            {
                case "": case "NEW_SELECTION": ids = found; break;
                case "SUBSET_SELECTION": ids = found.Where(old.Contains); break;
                default: throw Failure(name, "The selection type " + Text(values, 4) + " is not available here.");
            }
            var set = new SelectionSet((Table)layer.FeatureClass, ids);
            ((ESRI.ArcGIS.Carto.IFeatureSelection)layer).SelectionSet = set;
            if (layer is LayerView view) view.SelectedNone = set.Count == 0;
            return Done(name, set.Count + " features selected.");
        }

        /// <summary>The search distance "<number> <unit>" (Feet, Meters) in the linear unit of the data's spatial reference
        /// (the number as is without a unit or without a linear unit); 0 where none is given.</summary>
        private static double SearchDistance(string text, ESRI.ArcGIS.Geometry.ISpatialReference sr)
        {
            var p = text.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            string u = p.Length > 1 ? p[1].ToUpperInvariant() : "";
            double d, m = u == "FEET" ? 0.3048 : u == "METERS" ? 1 : 0;
            if (p.Length == 0 || !double.TryParse(p[0], out d)) return 0;
            var unit = (sr as ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem)?.CoordinateUnit;
            return m > 0 && unit != null ? d * m / unit.MetersPerUnit : d;
        }

        /// <summary>The feature class and the where clause (definition query and selection) of the layer or view of that
        /// name the tools made, else of the focus map's layer; false where there is none.</summary>
        internal static bool DecodeView(string name, out ITable table, out string where)
        {
            table = null; where = "";
            object view = null;
            if (!string.IsNullOrEmpty(name)) lock (Views) Views.TryGetValue(name, out view);
            var layer = (view ?? new GPUtilities().FindMapLayer(name ?? "")) as ESRI.ArcGIS.Carto.IFeatureLayer;
            if (layer == null || layer.FeatureClass == null) return false;
            table = (ITable)layer.FeatureClass;
            if (layer is LayerView lv) where = lv.Where;
            var sel = (layer as ESRI.ArcGIS.Carto.IFeatureSelection)?.SelectionSet;
            if (sel != null && sel.Count > 0) where = And(where, layer.FeatureClass.OIDFieldName + " IN (" + string.Join(",", ((SelectionSet)sel).Ids) + ")");
            return true;
        }
    }
}
