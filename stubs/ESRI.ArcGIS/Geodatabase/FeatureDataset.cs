// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.FeatureDataset.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>A feature dataset of a geodatabase folder: a subfolder holding shapefiles.</summary>
    public class FeatureDataset : IFeatureDataset, IGeoDataset, IFeatureClassContainer, INetworkCollection, IRelationshipClassContainer
    {
        private readonly Workspace ws;
        private readonly string name;
        /// <summary>
        /// The spatial reference given at creation lives only in this process-wide dictionary,
        /// keyed by folder path and ignoring case. ArcGIS stores it with the feature dataset, but
        /// here it is lost when the process ends, and after that the first feature class's spatial
        /// reference is used instead.
        /// </summary>
        private static readonly Dictionary<string, ISpatialReference> refs = new Dictionary<string, ISpatialReference>(StringComparer.OrdinalIgnoreCase);
        internal FeatureDataset(Workspace ws, string name) { this.ws = ws; this.name = name; }
        internal string Folder { get { return System.IO.Path.Combine(ws.Root, name); } }
        /// <summary>The spatial reference given at creation, else that of its first feature class.</summary>
        internal ISpatialReference SR
        {
            get
            {
                lock (refs) if (refs.TryGetValue(Folder, out var s)) return s;
                var first = FeatureClasses().FirstOrDefault();
                return first == null ? new UnknownCoordinateSystem() : ((IGeoDataset)first).SpatialReference;
            }
            set { lock (refs) refs[Folder] = value; }
        }
        private List<IFeatureClass> FeatureClasses()
        {
            return ws.DatasetsIn(Folder, esriDatasetType.esriDTFeatureClass, false).Cast<IFeatureClass>().ToList();
        }
        public IFeatureClass CreateFeatureClass(string name, IFields fields, UID CLSID, UID EXTCLSID, esriFeatureType featureType, string shapeFieldName, string configKeyword)
        {
            // CLSID, EXTCLSID and configKeyword are ignored here, so the new class gets none of
            // the behavior or storage settings that ArcGIS would take from them.
            return ws.CreateFeatureClassIn(Folder, name, fields, featureType, shapeFieldName);
        }
        public ISpatialReference SpatialReference { get { return SR; } }
        public IEnvelope Extent
        {
            get { var e = new Envelope(); foreach (IGeoDataset g in FeatureClasses()) e.Union(g.Extent); return e; }
        }
        public string Name { get { return name; } }
        private string browse;
        public string BrowseName { get { return browse ?? name; } set { browse = value; } }
        public esriDatasetType Type { get { return esriDatasetType.esriDTFeatureDataset; } }
        public string Category { get { return "Feature Dataset"; } }
        public IWorkspace Workspace { get { return ws; } }
        /// <summary>Its relationship classes are kept by its workspace.</summary>
        public IRelationshipClass CreateRelationshipClass(string relClassName, IObjectClass originClass, IObjectClass destinationClass, string forwardLabel, string backwardLabel, esriRelCardinality cardinality, esriRelNotification notification, bool isComposite, bool isAttributed, IFields relAttrFields, string originPrimaryKey, string destPrimaryKey, string originForeignKey, string destForeignKey)
        {
            return ws.CreateRelationshipClass(relClassName, originClass, destinationClass, forwardLabel, backwardLabel, cardinality, notification, isComposite, isAttributed, relAttrFields, originPrimaryKey, destPrimaryKey, originForeignKey, destForeignKey);
        }
        public IName FullName { get { return new FeatureDatasetName { Name = name, WorkspaceName = (IWorkspaceName)ws.FullName }; } }
        public IEnumDataset Subsets { get { return new EnumDataset(ws.DatasetsIn(Folder, esriDatasetType.esriDTAny, false)); } }
        public IPropertySet PropertySet { get { return new PropertySet(); } }
        public bool CanCopy() { return false; }
        public bool CanDelete() { return true; }
        /// <summary>
        /// Renaming is refused here, and Rename throws. ArcGIS can rename a feature dataset in a
        /// geodatabase.
        /// </summary>
        public bool CanRename() { return false; }
        public void Delete()
        {
            foreach (IDataset d in ws.DatasetsIn(Folder, esriDatasetType.esriDTAny, false)) d.Delete();
            if (Directory.Exists(Folder)) Directory.Delete(Folder, true);
        }
        public void Rename(string newName) { throw new COMException("A feature dataset cannot be renamed here."); }
        public IDataset Copy(string copyName, IWorkspace copyWorkspace) { throw new COMException("A feature dataset cannot be copied here."); }
        // IFeatureClassContainer.
        public int ClassCount { get { return FeatureClasses().Count; } }
        public IFeatureClass Class(int index) { return FeatureClasses()[index]; }
        public IFeatureClass get_Class(int index) { return Class(index); }
        public IFeatureClass ClassByName(string className)
        {
            return FeatureClasses().FirstOrDefault(f => string.Equals(((IDataset)f).Name, ESRI.ArcGIS.Geodatabase.Workspace.Clean(className), StringComparison.OrdinalIgnoreCase));
        }
        public IFeatureClass get_ClassByName(string className) { return ClassByName(className); }
        /// <summary>
        /// This always returns null here, because the feature classes carry no geodatabase ID.
        /// ArcGIS returns the class that has the given ID.
        /// </summary>
        public IFeatureClass ClassByID(int classID) { return null; }
        public IFeatureClass get_ClassByID(int classID) { return null; }
        public IEnumFeatureClass Classes { get { return new EnumFeatureClass(FeatureClasses()); } }
        // INetworkCollection: a folder holds no geometric networks; as in the host, a name not there is an error.
        public int GeometricNetworkCount { get { return 0; } }
        public IGeometricNetwork GeometricNetwork(int index) { throw new COMException("There is no geometric network " + index + "."); }
        public IGeometricNetwork get_GeometricNetwork(int index) { return GeometricNetwork(index); }
        public IGeometricNetwork GeometricNetworkByName(string name) { throw new COMException("There is no geometric network named " + name + " in " + this.name + ".", unchecked((int)0x80040351)); }
        public IGeometricNetwork get_GeometricNetworkByName(string name) { return GeometricNetworkByName(name); }
        public override string ToString() { return name; }
    }
}
