// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.Workspace.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.DataSourcesRaster;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>A workspace of the stand-in: a folder. Feature classes are shapefiles, tables dBASE files, rasters
    /// ESRI ASCII grids (.asc). In a geodatabase folder (.gdb, .mdb, in-memory) the object IDs are OBJECTID from 1 and
    /// each subfolder is a feature dataset; in a plain folder they are FID (OID for tables) from 0. Editing is two flags.</summary>
    public class Workspace : IWorkspace, IFeatureWorkspace, IWorkspace2, IWorkspaceEdit2, IDataset, IWorkspaceDomains, IWorkspaceDomains2, IRasterWorkspace2, IRasterWorkspaceEx, IMultiuserWorkspaceEdit, IRelationshipClassContainer
    {
        internal readonly string Root;
        internal readonly WorkspaceFactoryBase Factory;
        private bool editing, inOperation;
        /// <summary>
        /// Domains live only in this static dictionary, with one list for each workspace folder, so
        /// every Workspace on the same Root shares them and they are lost when the process ends;
        /// the host stores domains in the geodatabase itself.
        /// </summary>
        private static readonly Dictionary<string, List<IDomain>> domains = new Dictionary<string, List<IDomain>>(StringComparer.OrdinalIgnoreCase);
        internal Workspace(WorkspaceFactoryBase factory, string root)
        {
            Factory = factory;
            // Windows paths of the callers: on this system the separator is '/'.
            if (System.IO.Path.DirectorySeparatorChar == '/') root = root.Replace('\\', '/');
            Root = System.IO.Path.GetFullPath(root).TrimEnd('/', '\\');
        }

        internal bool IsGdb
        {
            get
            {
                return Factory.WorkspaceType != esriWorkspaceType.esriFileSystemWorkspace
                    || IsGdbPath(Root) || IsGdbPath(System.IO.Path.GetDirectoryName(Root) ?? "");
            }
        }
        private static bool IsGdbPath(string p)
        {
            return p.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) || p.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase);
        }
        /// <summary>The workspace folder of a catalog path's folder: a feature dataset's folder (a subfolder of a
        /// geodatabase folder) gives its geodatabase, as the host's catalog paths gdb\dataset\class do.</summary>
        internal static string CatalogWorkspace(string folder)
        {
            var parent = System.IO.Path.GetDirectoryName((folder ?? "").Replace('\\', '/').TrimEnd('/'));
            return !IsGdbPath(folder ?? "") && !string.IsNullOrEmpty(parent) && IsGdbPath(parent) ? parent : folder;
        }
        /// <summary>A dataset name without folder or extension.</summary>
        internal static string Clean(string name)
        {
            name = (name ?? "").Trim();
            int slash = Math.Max(name.LastIndexOf('\\'), name.LastIndexOf('/'));
            if (slash >= 0) name = name.Substring(slash + 1);
            foreach (var ext in new[] { ".shp", ".dbf", ".asc" })
                if (name.EndsWith(ext, StringComparison.OrdinalIgnoreCase)) name = name.Substring(0, name.Length - ext.Length);
            return name;
        }
        /// <summary>The folders a dataset may be in: the root, and in a geodatabase folder its feature datasets.</summary>
        internal IEnumerable<string> Folders()
        {
            yield return Root;
            if (IsGdb && Directory.Exists(Root)) foreach (var d in Directory.GetDirectories(Root).OrderBy(x => x)) yield return d;
        }
        /// <summary>The name as a dataset file of the workspace spells it (the host's file names ignore case), else as given.</summary>
        private string OnDisk(string name)
        {
            foreach (var f in Folders())
                foreach (var ext in new[] { "*.shp", "*.dbf" })
                {
                    var hit = Files(f, ext).Select(x => System.IO.Path.GetFileNameWithoutExtension(x)).FirstOrDefault(x => string.Equals(x, name, StringComparison.OrdinalIgnoreCase));
                    if (hit != null) return hit;
                }
            return name;
        }
        private string FolderOf(string name, string ext)
        {
            return Folders().FirstOrDefault(f => File.Exists(System.IO.Path.Combine(f, name + ext)));
        }
        internal FeatureDataset DatasetOf(string folder)
        {
            return string.Equals(folder, Root, StringComparison.OrdinalIgnoreCase) ? null : new FeatureDataset(this, System.IO.Path.GetFileName(folder));
        }

        // IWorkspace.
        public string PathName { get { return Root; } }
        public esriWorkspaceType Type { get { return IsGdb && Factory.WorkspaceType == esriWorkspaceType.esriFileSystemWorkspace ? esriWorkspaceType.esriLocalDatabaseWorkspace : Factory.WorkspaceType; } }
        public IWorkspaceFactory WorkspaceFactory { get { return Factory; } }
        public IPropertySet ConnectionProperties
        {
            get { var p = new PropertySet(); p.SetProperty("DATABASE", Root); return p; }
        }
        public bool IsDirectory() { return !IsGdb; }
        public bool Exists() { return Directory.Exists(Root); }
        public void ExecuteSQL(string sqlStmt) { throw new COMException("SQL statements are not supported by a folder workspace."); }
        private IEnumerable<string> Files(string folder, string pattern)
        {
            return Directory.Exists(folder) ? Directory.GetFiles(folder, pattern).OrderBy(f => f, StringComparer.OrdinalIgnoreCase) : Enumerable.Empty<string>();
        }
        /// <summary>The datasets of a folder of the given type: shapefiles, dBASE tables without a shapefile, grids, feature datasets.</summary>
        internal List<IDataset> DatasetsIn(string folder, esriDatasetType type, bool withFeatureDatasets)
        {
            var list = new List<IDataset>();
            bool any = type == esriDatasetType.esriDTAny;
            if (withFeatureDatasets && IsGdb && (any || type == esriDatasetType.esriDTFeatureDataset) && Directory.Exists(folder))
                foreach (var d in Directory.GetDirectories(folder).OrderBy(x => x)) list.Add(new FeatureDataset(this, System.IO.Path.GetFileName(d)));
            if (any || type == esriDatasetType.esriDTFeatureClass)
                foreach (var f in Files(folder, "*.shp")) list.Add(Open(folder, System.IO.Path.GetFileNameWithoutExtension(f), true));
            if (any || type == esriDatasetType.esriDTTable)
                foreach (var f in Files(folder, "*.dbf"))
                    if (!File.Exists(System.IO.Path.ChangeExtension(f, ".shp"))) list.Add(Open(folder, System.IO.Path.GetFileNameWithoutExtension(f), false));
            if (any || type == esriDatasetType.esriDTRasterDataset)
                foreach (var f in Files(folder, "*.asc")) list.Add((IDataset)OpenRasterDataset(f));
            return list;
        }
        public IEnumDataset Datasets(esriDatasetType datasetType) { return new EnumDataset(DatasetsIn(Root, datasetType, true)); }
        public IEnumDataset get_Datasets(esriDatasetType datasetType) { return Datasets(datasetType); }
        public IEnumDatasetName DatasetNames(esriDatasetType datasetType)
        {
            return new EnumDatasetName(DatasetsIn(Root, datasetType, true).Select(d => (IDatasetName)d.FullName).ToList());
        }
        public IEnumDatasetName get_DatasetNames(esriDatasetType datasetType) { return DatasetNames(datasetType); }

        // IFeatureWorkspace.
        private Table Open(string folder, string name, bool feature)
        {
            var t = Table.OpenFile(this, folder, name, feature);
            t.Dataset = DatasetOf(folder);
            return t;
        }
        public IFeatureClass OpenFeatureClass(string name)
        {
            name = OnDisk(Clean(name));
            var folder = FolderOf(name, ".shp");
            if (folder == null) throw new COMException("The feature class " + name + " was not found in " + Root + ".", unchecked((int)0x80040351));
            return (IFeatureClass)Open(folder, name, true);
        }
        public IQueryDef CreateQueryDef() { return new QueryDef(this); }
        public ITable OpenTable(string name)
        {
            name = OnDisk(Clean(name));
            var folder = FolderOf(name, ".shp");
            if (folder != null) return Open(folder, name, true);
            folder = FolderOf(name, ".dbf");
            if (folder == null) throw new COMException("The table " + name + " was not found in " + Root + ".", unchecked((int)0x80040351));
            return Open(folder, name, false);
        }
        public IFeatureDataset OpenFeatureDataset(string name)
        {
            name = Clean(name);
            if (!IsGdb || !Directory.Exists(System.IO.Path.Combine(Root, name)))
                throw new COMException("The feature dataset " + name + " was not found in " + Root + ".", unchecked((int)0x80040352));
            return new FeatureDataset(this, name);
        }
        // IRelationshipClassContainer: a relationship class is a text file <name>.rel in the workspace folder naming its
        // classes, keys, labels and cardinality ("key=value" a line); it relates the rows whose keys have the same value.
        public IRelationshipClass OpenRelationshipClass(string name)
        {
            name = Clean(name);
            var path = System.IO.Path.Combine(Root, name + ".rel");
            if (!File.Exists(path)) throw new COMException("The relationship class " + name + " was not found in " + Root + ".", unchecked((int)0x80040351));
            var v = File.ReadAllLines(path).Where(l => l.Contains("=")).ToDictionary(l => l.Substring(0, l.IndexOf('=')), l => l.Substring(l.IndexOf('=') + 1));
            return new MemoryRelationshipClass(name, (IObjectClass)OpenTable(v["Origin"]), v["OriginPrimaryKey"], (IObjectClass)OpenTable(v["Destination"]),
                v["OriginForeignKey"], v["ForwardLabel"], v["BackwardLabel"], (esriRelCardinality)Enum.Parse(typeof(esriRelCardinality), v["Cardinality"]));
        }
        /// <summary>
        /// The notification, composite and attributed flags, the relationship attribute fields and
        /// the destination keys are not written to the .rel file, so this stub drops them, whereas
        /// the host's relationship class keeps them.
        /// </summary>
        public IRelationshipClass CreateRelationshipClass(string relClassName, IObjectClass originClass, IObjectClass destinationClass, string forwardLabel, string backwardLabel, esriRelCardinality cardinality, esriRelNotification notification, bool isComposite, bool isAttributed, IFields relAttrFields, string originPrimaryKey, string destPrimaryKey, string originForeignKey, string destForeignKey)
        {
            relClassName = Clean(relClassName);
            var path = System.IO.Path.Combine(Root, relClassName + ".rel");
            if (File.Exists(path)) throw new COMException("The dataset " + relClassName + " already exists in " + Root + ".", unchecked((int)0x80040356));
            File.WriteAllLines(path, new[] { "Origin=" + ((IDataset)originClass).Name, "Destination=" + ((IDataset)destinationClass).Name,
                "OriginPrimaryKey=" + originPrimaryKey, "OriginForeignKey=" + originForeignKey, "ForwardLabel=" + forwardLabel,
                "BackwardLabel=" + backwardLabel, "Cardinality=" + cardinality });
            return OpenRelationshipClass(relClassName);
        }
        /// <summary>The relationship classes of the workspace in which the dataset named takes the role given.</summary>
        internal EnumRelationshipClass RelationshipClassesOf(string datasetName, esriRelRole role)
        {
            var e = new EnumRelationshipClass();
            foreach (var f in Files(Root, "*.rel"))
            {
                var r = (MemoryRelationshipClass)OpenRelationshipClass(System.IO.Path.GetFileNameWithoutExtension(f));
                bool origin = string.Equals(((IDataset)r.OriginClass).Name, datasetName, StringComparison.OrdinalIgnoreCase);
                bool destination = string.Equals(((IDataset)r.DestinationClass).Name, datasetName, StringComparison.OrdinalIgnoreCase);
                if ((origin && role != esriRelRole.esriRelRoleDestination) || (destination && role != esriRelRole.esriRelRoleOrigin)) e.Items.Add(r);
            }
            return e;
        }
        internal IFeatureClass CreateFeatureClassIn(string folder, string name, IFields fields, esriFeatureType featureType, string shapeFieldName)
        {
            name = Clean(name);
            if (Folders().Any(f => File.Exists(System.IO.Path.Combine(f, name + ".shp")) || File.Exists(System.IO.Path.Combine(f, name + ".dbf"))))
                throw new COMException("The dataset " + name + " already exists in " + Root + ".", unchecked((int)0x80040356));
            var fc = new FeatureClass(this, folder, name) { FType = featureType };
            var created = (FeatureClass)Table.CreateFile(fc, fields);
            created.Dataset = DatasetOf(folder);
            return created;
        }
        /// <summary>
        /// The CLSID, extension CLSID, shape field name and configuration keyword are ignored in
        /// this stub, whereas the host's CreateFeatureClass uses them.
        /// </summary>
        public IFeatureClass CreateFeatureClass(string name, IFields fields, UID CLSID, UID EXTCLSID, esriFeatureType featureType, string shapeFieldName, string configKeyword)
        {
            return CreateFeatureClassIn(Root, name, fields, featureType, shapeFieldName);
        }
        public ITable CreateTable(string name, IFields fields, UID CLSID, UID EXTCLSID, string configKeyword)
        {
            name = Clean(name);
            if (Folders().Any(f => File.Exists(System.IO.Path.Combine(f, name + ".shp")) || File.Exists(System.IO.Path.Combine(f, name + ".dbf"))))
                throw new COMException("The dataset " + name + " already exists in " + Root + ".", unchecked((int)0x80040356));
            return Table.CreateFile(new Table(this, Root, name), fields);
        }
        public IFeatureDataset CreateFeatureDataset(string name, ISpatialReference spatialReference)
        {
            name = Clean(name);
            var dir = System.IO.Path.Combine(Root, name);
            if (Directory.Exists(dir)) throw new COMException("The dataset " + name + " already exists in " + Root + ".", unchecked((int)0x80040356));
            Directory.CreateDirectory(dir);
            return new FeatureDataset(this, name) { SR = spatialReference };
        }

        // IWorkspace2.
        public bool NameExists(esriDatasetType type, string name)
        {
            name = Clean(name);
            switch (type)
            {
                case esriDatasetType.esriDTFeatureClass: return FolderOf(name, ".shp") != null;
                case esriDatasetType.esriDTTable: return FolderOf(name, ".dbf") != null;
                case esriDatasetType.esriDTRasterDataset: return File.Exists(System.IO.Path.Combine(Root, name + ".asc"));
                case esriDatasetType.esriDTFeatureDataset: return IsGdb && Directory.Exists(System.IO.Path.Combine(Root, name));
            }
            return FolderOf(name, ".shp") != null || FolderOf(name, ".dbf") != null || File.Exists(System.IO.Path.Combine(Root, name + ".asc"))
                || (IsGdb && Directory.Exists(System.IO.Path.Combine(Root, name)));
        }
        public bool get_NameExists(esriDatasetType type, string name) { return NameExists(type, name); }

        // IWorkspaceEdit: plain flags (every change is written at once).
        public void StartEditing(bool withUndoRedo) { editing = true; }
        /// <summary>
        /// Each change is written to disk when it is made, so StopEditing(false) discards nothing
        /// here, unlike the host, which throws away unsaved edits when saveEdits is false.
        /// </summary>
        public void StopEditing(bool saveEdits) { editing = false; inOperation = false; }
        public void StartEditOperation() { inOperation = true; }
        public void StopEditOperation() { inOperation = false; }
        /// <summary>
        /// Only the flag is cleared, and the changes of the operation stay on disk, whereas the
        /// host undoes an aborted edit operation.
        /// </summary>
        public void AbortEditOperation() { inOperation = false; }
        public bool IsBeingEdited() { return editing; }
        public bool IsInEditOperation { get { return inOperation; } }
        /// <summary>
        /// This stub keeps no undo or redo history, so these two calls, like the withUndoRedo
        /// argument of StartEditing, have no effect.
        /// </summary>
        public void EnableUndoRedo() { }
        public void DisableUndoRedo() { }
        /// <summary>
        /// Always reports no edits, because nothing is held unsaved here, whereas the host reports
        /// whether the edit session has unsaved edits.
        /// </summary>
        public void HasEdits(ref bool hasEdits) { hasEdits = false; }
        public bool SupportsMultiuserEditSessionMode(esriMultiuserEditSessionMode editMode) { return false; }
        public void StartMultiuserEditing(esriMultiuserEditSessionMode editMode) { throw new COMException("A folder workspace has no multiuser editing."); }

        // IWorkspaceDomains: kept in memory for the folder.
        private List<IDomain> DomainList { get { lock (domains) { if (!domains.TryGetValue(Root, out var l)) domains[Root] = l = new List<IDomain>(); return l; } } }
        public IEnumDomain Domains { get { return new EnumDomain(new List<IDomain>(DomainList)); } }
        public IDomain DomainByName(string domainName) { return DomainList.FirstOrDefault(d => string.Equals(d.Name, domainName, StringComparison.OrdinalIgnoreCase)); }
        public IDomain get_DomainByName(string domainName) { return DomainByName(domainName); }
        public int AddDomain(IDomain domain)
        {
            if (DomainByName(domain.Name) != null) throw new COMException("The domain " + domain.Name + " already exists.", unchecked((int)0x80040907));
            DomainList.Add(domain); return DomainList.Count;
        }
        public void DeleteDomain(string domainName) { DomainList.RemoveAll(d => string.Equals(d.Name, domainName, StringComparison.OrdinalIgnoreCase)); }
        public bool CanDeleteDomain(string domainName) { return true; }

        // Rasters: ESRI ASCII grids (.asc) in the folder.
        private string RasterPath(string name)
        {
            if (System.IO.Path.IsPathRooted(name) && File.Exists(name)) return name;
            name = Clean(name);
            var path = System.IO.Path.Combine(Root, name + ".asc");
            // The host's file names ignore case.
            return File.Exists(path) ? path : Files(Root, "*.asc").FirstOrDefault(f => string.Equals(System.IO.Path.GetFileName(f), name + ".asc", StringComparison.OrdinalIgnoreCase)) ?? path;
        }
        public IRasterDataset OpenRasterDataset(string name)
        {
            var path = RasterPath(name);
            if (!File.Exists(path)) throw new COMException("The raster dataset " + name + " was not found in " + Root + ".", unchecked((int)0x80040351));
            return new RasterDataset(this, path);
        }
        public IRasterCatalog OpenRasterCatalog(string name) { throw new COMException("Raster catalogs are not supported by a folder workspace."); }
        /// <summary>
        /// The format, cell height, band count and permanent flag are ignored: this stub always
        /// writes an ESRI ASCII grid at the path RasterPath gives, with cellsizeX as its cell size,
        /// while the host writes the format named.
        /// </summary>
        public IRasterDataset CreateRasterDataset(string name, string format, IPoint origin, int columnCount, int rowCount, double cellsizeX, double cellsizeY, int numBands, rstPixelType pixelType, ISpatialReference spatialReference, bool permanent)
        {
            var path = RasterPath(name);
            var grid = new AsciiGrid(columnCount, rowCount, origin == null || origin.IsEmpty ? 0 : origin.X, origin == null || origin.IsEmpty ? 0 : origin.Y, cellsizeX, pixelType);
            Directory.CreateDirectory(Root);
            grid.Save(path);
            RasterDataset.WritePrj(path, spatialReference);
            return new RasterDataset(this, path);
        }

        // IDataset of the workspace itself.
        public string Name { get { return System.IO.Path.GetFileName(Root); } }
        private string browse;
        public string BrowseName { get { return browse ?? Name; } set { browse = value; } }
        esriDatasetType IDataset.Type { get { return esriDatasetType.esriDTContainer; } }
        public string Category { get { return Factory.GetWorkspaceDescription(false); } }
        IWorkspace IDataset.Workspace { get { return this; } }
        public IName FullName { get { return new WorkspaceName { PathName = Root, WorkspaceFactoryProgID = Factory.ProgID }; } }
        public IEnumDataset Subsets { get { return Datasets(esriDatasetType.esriDTAny); } }
        public IPropertySet PropertySet { get { return ConnectionProperties; } }
        public bool CanCopy() { return false; }
        public bool CanDelete() { return true; }
        public bool CanRename() { return false; }
        public void Delete() { if (Directory.Exists(Root)) Directory.Delete(Root, true); }
        public void Rename(string name) { throw new COMException("A workspace cannot be renamed."); }
        public IDataset Copy(string copyName, IWorkspace copyWorkspace) { throw new COMException("A workspace cannot be copied."); }
        public override string ToString() { return Root; }
    }
}
