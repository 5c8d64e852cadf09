// Stand-in for the host's geoprocessing tool MakeFeatureLayer (data management) of ESRI.ArcGIS.Geoprocessing.GeoProcessor,
// with the feature layer it makes.
using System;
using System.Linq;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>MakeFeatureLayer (in_features, out_layer, where_clause): a layer of the features of a feature class,
        /// layer or view (its selected ones where it has a selection) that the where clause selects, kept by its name
        /// for the tools that name it later (a layer of that name is replaced). It is not put into the map.</summary>
        private IGeoProcessorResult ToolMakeFeatureLayer(string name, IVariantArray values)
        {
            object input = Named(values == null || values.Count < 1 ? null : values.Element(0));
            string where = Text(values, 2);
            IFeatureClass fc = null;
            if (input is ESRI.ArcGIS.Carto.IFeatureLayer layer)
            {
                fc = layer.FeatureClass;
                if (layer is LayerView lv) where = And(lv.Where, where);
                var sel = (layer as ESRI.ArcGIS.Carto.IFeatureSelection)?.SelectionSet;
                if (sel != null && sel.Count > 0) where = And(where, fc.OIDFieldName + " IN (" + string.Join(",", ((SelectionSet)sel).Ids) + ")");
            }
            else fc = input as IFeatureClass ?? TableOf(input) as IFeatureClass;
            if (fc == null) throw Failure(name, "The input " + Text(values, 0) + " does not exist or is not a feature class.");
            string output = Text(values, 1).Trim();
            if (output.Length == 0) throw Failure(name, "No output layer name is given.");
            var view = new LayerView { FeatureClass = fc, Name = output, Where = where.Trim() };
            try { ((ITable)view).RowCount(null); }
            catch (System.Runtime.InteropServices.COMException e) { throw Failure(name, e.Message); }
            lock (Views) Views[output] = view;
            lock (Joins) Joins.Remove(view);
            return Done(name);
        }

        /// <summary>A feature layer the tools made: its class's features that its where clause selects and, where it
        /// has a selection, of those the selected ones; what is written goes to the feature class.</summary>
        private sealed class LayerView : ESRI.ArcGIS.Carto.FeatureLayer, ITable
        {
            internal string Where = "";
            private IQueryFilter Filter(IQueryFilter filter)
            {
                if (Where.Length == 0) return filter;
                var f = filter == null ? new QueryFilter() : (IQueryFilter)((IClone)filter).Clone();
                f.WhereClause = And(Where, f.WhereClause);
                return f;
            }
            /// <summary>A selection tool selected nothing: the view then holds no features (until another selection).</summary>
            internal bool SelectedNone;
            public override ISelectionSet SelectionSet { get { return base.SelectionSet; } set { base.SelectionSet = value; SelectedNone = false; } }
            private bool HasSelection { get { var s = SelectionSet; return s != null && (s.Count > 0 || SelectedNone); } }
            /// <summary>The features the where clause selects, whatever is selected.</summary>
            internal ICursor All(IQueryFilter filter) { return ((ITable)FeatureClass).Search(Filter(filter), false); }
            private ICursor Rows(IQueryFilter filter, bool update)
            {
                ICursor c;
                if (!HasSelection) return update ? ((ITable)FeatureClass).Update(Filter(filter), false) : All(filter);
                if (update) ((SelectionSet)SelectionSet).Update(Filter(filter), false, out c); else SelectionSet.Search(Filter(filter), false, out c);
                return c;
            }
            public override IFeatureCursor Search(IQueryFilter queryFilter, bool recycling) { return (IFeatureCursor)Rows(queryFilter, false); }
            ICursor ITable.Search(IQueryFilter queryFilter, bool recycling) { return Rows(queryFilter, false); }
            ICursor ITable.Update(IQueryFilter queryFilter, bool recycling) { return Rows(queryFilter, true); }
            int ITable.RowCount(IQueryFilter queryFilter)
            {
                int n = 0;
                for (var c = Rows(queryFilter, false); c.NextRow() != null;) n++;
                return n;
            }
            void ITable.DeleteSearchedRows(IQueryFilter queryFilter)
            {
                var c = Rows(queryFilter, false);
                var ids = Enumerable.Empty<int>().ToList();
                for (var r = c.NextRow(); r != null; r = c.NextRow()) ids.Add(r.OID);
                foreach (var id in ids) ((Table)FeatureClass).DeleteRecord(id);
            }
            ISelectionSet ITable.Select(IQueryFilter queryFilter, esriSelectionType selType, esriSelectionOption selOption, IWorkspace selectionContainer)
            {
                var set = ((ITable)FeatureClass).Select(Filter(queryFilter), selType, selOption, selectionContainer);
                return HasSelection ? new SelectionSet((Table)FeatureClass, ((SelectionSet)set).Ids.Where(((SelectionSet)SelectionSet).Ids.Contains)) : set;
            }
        }
    }
}
