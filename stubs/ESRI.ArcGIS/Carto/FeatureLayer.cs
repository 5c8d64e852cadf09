// Stand-in for the host's ESRI.ArcGIS.Carto.FeatureLayer: keeps its feature class and name (no drawing).
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Carto
{
    [ProgId("esriCarto.FeatureLayer"), Guid("E663A651-8AAD-11D0-BEC7-00805F7C4268")]
    public class FeatureLayer : DatasetLayer, IFeatureLayer, IGeoFeatureLayer, IFeatureLayerDefinition, IFeatureSelection, IDisplayRelationshipClass, IDisplayTable, ITable, ITableSelection, IGeoDataset
    {
        // IDataset (as the host's feature layer is one): that of its feature class.
        protected override IDataset Dataset { get { return (IDataset)FeatureClass; } }
        // IGeoDataset (as the host's feature layer is one): that of its feature class.
        ESRI.ArcGIS.Geometry.ISpatialReference IGeoDataset.SpatialReference { get { return ((IGeoDataset)FeatureClass).SpatialReference; } }
        ESRI.ArcGIS.Geometry.IEnvelope IGeoDataset.Extent { get { return ((IGeoDataset)FeatureClass).Extent; } }
        // ITable (as the host's feature layer is one): the table of its feature class.
        private ITable Table { get { return (ITable)FeatureClass; } }
        IRow ITable.CreateRow() { return Table.CreateRow(); }
        IRow ITable.GetRow(int OID) { return Table.GetRow(OID); }
        ICursor ITable.GetRows(object oids, bool recycling) { return Table.GetRows(oids, recycling); }
        IRowBuffer ITable.CreateRowBuffer() { return Table.CreateRowBuffer(); }
        ICursor ITable.Search(IQueryFilter queryFilter, bool recycling) { return Table.Search(queryFilter, recycling); }
        ICursor ITable.Update(IQueryFilter queryFilter, bool recycling) { return Table.Update(queryFilter, recycling); }
        ICursor ITable.Insert(bool useBuffering) { return Table.Insert(useBuffering); }
        int ITable.RowCount(IQueryFilter queryFilter) { return Table.RowCount(queryFilter); }
        void ITable.DeleteSearchedRows(IQueryFilter queryFilter) { Table.DeleteSearchedRows(queryFilter); }
        void ITable.UpdateSearchedRows(IQueryFilter queryFilter, IRowBuffer buffer) { Table.UpdateSearchedRows(queryFilter, buffer); }
        ISelectionSet ITable.Select(IQueryFilter queryFilter, esriSelectionType selType, esriSelectionOption selOption, IWorkspace selectionContainer) { return Table.Select(queryFilter, selType, selOption, selectionContainer); }
        IFields IClass.Fields { get { return Table.Fields; } }
        int IClass.FindField(string name) { return Table.FindField(name); }
        bool IClass.HasOID { get { return Table.HasOID; } }
        string IClass.OIDFieldName { get { return Table.OIDFieldName; } }
        ESRI.ArcGIS.esriSystem.UID IClass.CLSID { get { return Table.CLSID; } }
        ESRI.ArcGIS.esriSystem.UID IClass.EXTCLSID { get { return Table.EXTCLSID; } }
        IIndexes IClass.Indexes { get { return Table.Indexes; } }
        void IClass.AddField(IField field) { Table.AddField(field); }
        void IClass.DeleteField(IField field) { Table.DeleteField(field); }
        void IClass.AddIndex(IIndex index) { Table.AddIndex(index); }
        void IClass.DeleteIndex(IIndex index) { Table.DeleteIndex(index); }

        private string name;

        /// <summary>Without a name of its own the layer shows its feature class's alias name.</summary>
        public virtual string Name
        {
            get
            {
                if (name == null && FeatureClass != null) return FeatureClass.AliasName;
                return name;
            }
            set { name = value; }
        }

        public virtual IFeatureClass FeatureClass { get; set; }
        public virtual bool Valid { get { return FeatureClass != null; } }
        public virtual bool Visible { get; set; } = true;
        public virtual bool Selectable { get; set; } = true;
        /// <summary>"Shapefile Feature Class" for a class in a folder workspace, else a geodatabase feature class.</summary>
        public virtual string DataSourceType
        {
            get
            {
                var ds = FeatureClass as IDataset;
                if (ds == null || ds.Workspace == null) return "";
                return ds.Workspace.Type == esriWorkspaceType.esriFileSystemWorkspace ? "Shapefile Feature Class" : "File Geodatabase Feature Class";
            }
        }

        // IGeoFeatureLayer, IFeatureLayerDefinition: kept, nothing is drawn.
        public virtual IFeatureRenderer Renderer { get; set; }
        // IDisplayRelationshipClass: the joins the layer shows, the last one given first (Nothing removes every join).
        public virtual IRelationshipClass RelationshipClass { get; private set; }
        public virtual esriJoinType JoinType { get; private set; }
        private readonly System.Collections.Generic.List<IRelationshipClass> joins = new System.Collections.Generic.List<IRelationshipClass>();
        public virtual void DisplayRelationshipClass(IRelationshipClass relClass, esriJoinType joinType)
        {
            RelationshipClass = relClass; JoinType = joinType;
            if (relClass == null) joins.Clear(); else joins.Add(relClass);
        }
        // IDisplayTable: the table of the feature class, with the joins where the layer has any; its selection.
        public virtual ITable DisplayTable { get { return joins.Count == 0 ? (ITable)FeatureClass : new RelQueryTable((ITable)FeatureClass, joins); } }
        public virtual ISelectionSet DisplaySelectionSet { get { return SelectionSet; } }
        public virtual ESRI.ArcGIS.esriSystem.UID RendererPropertyPageClassID { get; set; }
        /// <summary>The label classes: one "Default" class to begin with.</summary>
        public virtual IAnnotateLayerPropertiesCollection AnnotationProperties { get; set; } = DefaultLabels();
        private static IAnnotateLayerPropertiesCollection DefaultLabels() { var c = new AnnotateLayerPropertiesCollection(); c.Add(new LabelEngineLayerProperties()); return c; }
        public virtual bool DisplayAnnotation { get; set; }
        public virtual string DisplayField { get; set; } = "";
        public virtual IFeatureClass DisplayFeatureClass { get { return FeatureClass; } }
        public virtual Display.IColor SelectionColor { get; set; }
        /// <summary>The features of the feature class, whatever is selected (as the host's layer searches).</summary>
        public virtual IFeatureCursor Search(IQueryFilter queryFilter, bool recycling)
        {
            return FeatureClass.Search(queryFilter, recycling);
        }
        public virtual string DefinitionExpression { get; set; } = "";

        // IFeatureSelection
        private ISelectionSet selectionSet;
        /// <summary>The selection: an empty one of the feature class until features are selected.</summary>
        public virtual ISelectionSet SelectionSet { get { if (selectionSet == null && FeatureClass != null) Clear(); return selectionSet; } set { selectionSet = value; } }
        /// <summary>Selects the layer's features that meet the filter (only the first found where justOne), combined with
        /// the old selection by the method.</summary>
        public virtual void SelectFeatures(IQueryFilter filter, esriSelectionResultEnum method, bool justOne)
        {
            if (FeatureClass == null) return;
            var old = Ids(SelectionSet);
            var hit = Ids(FeatureClass.Select(filter, esriSelectionType.esriSelectionTypeHybrid, esriSelectionOption.esriSelectionOptionNormal, null));
            if (justOne) hit = hit.Take(1).ToList();
            IEnumerable<int> ids = hit;
            if (method == esriSelectionResultEnum.esriSelectionResultAdd) ids = old.Union(hit);
            else if (method == esriSelectionResultEnum.esriSelectionResultSubtract) ids = old.Except(hit);
            else if (method == esriSelectionResultEnum.esriSelectionResultAnd) ids = old.Intersect(hit);
            else if (method == esriSelectionResultEnum.esriSelectionResultXOR) ids = old.Except(hit).Union(hit.Except(old));
            var set = FeatureClass.Select(null, esriSelectionType.esriSelectionTypeHybrid, esriSelectionOption.esriSelectionOptionEmpty, null);
            foreach (var id in ids.ToList()) set.Add(id);
            SelectionSet = set;
        }
        private static List<int> Ids(ISelectionSet set)
        {
            var l = new List<int>(); var e = set.IDs; e.Reset();
            for (int id = e.Next(); id >= 0; id = e.Next()) l.Add(id);
            return l;
        }
        public virtual void SelectionChanged() { }
        /// <summary>Adds the feature to the selection (an empty one of the feature class where there is none).</summary>
        public virtual void Add(IFeature feature)
        {
            if (SelectionSet == null) Clear();
            if (SelectionSet != null && feature != null) SelectionSet.Add(feature.OID);
        }
        /// <summary>Leaves an empty selection.</summary>
        public virtual void Clear()
        {
            SelectionSet = FeatureClass?.Select(null, esriSelectionType.esriSelectionTypeHybrid, esriSelectionOption.esriSelectionOptionEmpty, null);
        }
    }
}
