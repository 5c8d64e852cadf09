// Helper of the stand-in (not a host type): the shared base of the workspace factories.
using System;
using System.IO;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>What every workspace factory of the stand-in does: it opens a folder (creating none on open) and
    /// creates a folder on Create. A path property (DATABASE, PATH or INSTANCE naming a folder) opens the same way.</summary>
    public abstract class WorkspaceFactoryBase : IWorkspaceFactory, IWorkspaceFactory2
    {
        public abstract string ProgID { get; }
        public virtual esriWorkspaceType WorkspaceType { get { return esriWorkspaceType.esriFileSystemWorkspace; } }
        public abstract string GetWorkspaceDescription(bool plural);
        public UID GetClassID() { return new UID { Value = ProgID }; }
        /// <summary>The folder a new workspace of this kind gets (the name as given).</summary>
        protected virtual string NewFolder(string parentDirectory, string name) { return System.IO.Path.Combine(parentDirectory ?? "", name ?? ""); }
        public virtual IWorkspace OpenFromFile(string fileName, int hWnd)
        {
            var onDisk = string.IsNullOrEmpty(fileName) ? null : OnDisk(fileName);
            if (onDisk == null)
                throw new COMException("The workspace " + fileName + " cannot be opened: no such folder.", unchecked((int)0x80040228));
            return new Workspace(this, onDisk);
        }
        /// <summary>The folder as it is spelt on disk, its names found ignoring case as the host's file system finds
        /// them (of names that differ only in case, the one the path goes on in); null where there is none.</summary>
        internal static string OnDisk(string path)
        {
            var full = System.IO.Path.GetFullPath(path.Replace('\\', '/'));
            return OnDisk("/", full.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries), 0);
        }
        private static string OnDisk(string dir, string[] parts, int i)
        {
            if (i == parts.Length) return dir;
            string[] found;
            try { found = Directory.GetDirectories(dir); } catch (Exception) { return null; }
            foreach (var d in System.Linq.Enumerable.OrderBy(found, d => System.IO.Path.GetFileName(d) == parts[i] ? 0 : 1))
                if (string.Equals(System.IO.Path.GetFileName(d), parts[i], StringComparison.OrdinalIgnoreCase) && OnDisk(d, parts, i + 1) is string r) return r;
            return null;
        }
        public virtual IWorkspace Open(IPropertySet connectionProperties, int hWnd)
        {
            foreach (var key in new[] { "DATABASE", "PATH", "INSTANCE" })
            {
                object v;
                try { v = connectionProperties.GetProperty(key); } catch (COMException) { continue; }
                var s = Convert.ToString(v);
                if (!string.IsNullOrEmpty(s) && OnDisk(s) != null) return OpenFromFile(s, hWnd);
            }
            throw new COMException("The connection properties name no folder that can be opened.", unchecked((int)0x80040228));
        }
        public IWorkspace OpenFromString(string connectStr, int hWnd)
        {
            var props = new PropertySet();
            foreach (var part in (connectStr ?? "").Split(';'))
            {
                int eq = part.IndexOf('=');
                if (eq > 0) props.SetProperty(part.Substring(0, eq).Trim(), part.Substring(eq + 1).Trim());
            }
            return Open(props, hWnd);
        }
        public virtual IWorkspaceName Create(string parentDirectory, string name, IPropertySet connectionProperties, int hWnd)
        {
            var path = NewFolder(OnDisk(parentDirectory ?? "") ?? parentDirectory, name);
            path = OnDisk(path) ?? path;
            Directory.CreateDirectory(path);
            return new WorkspaceName { PathName = System.IO.Path.GetFullPath(path), WorkspaceFactoryProgID = ProgID };
        }
        public bool IsWorkspace(string fileName) { return !string.IsNullOrEmpty(fileName) && OnDisk(fileName) != null; }
        public bool ContainsWorkspace(string parentDirectory, object fileNames) { return Directory.Exists(parentDirectory); }

        /// <summary>The factory a ProgID names; without one, a folder of .gdb/.mdb gets that kind and any other the shapefile kind.</summary>
        internal static IWorkspaceFactory FromProgID(string progID, string path)
        {
            string p = (progID ?? "").ToLowerInvariant();
            if (p.Contains("filegdb")) return new ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory();
            if (p.Contains("access")) return new ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory();
            if (p.Contains("inmemory")) return new ESRI.ArcGIS.DataSourcesGDB.InMemoryWorkspaceFactory();
            if (p.Contains("sde")) return new ESRI.ArcGIS.DataSourcesGDB.SdeWorkspaceFactory();
            if (p.Contains("raster")) return new ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory();
            if (p.Contains("shapefile")) return new ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory();
            string lp = (path ?? "").TrimEnd('/', '\\').ToLowerInvariant();
            if (lp.EndsWith(".gdb")) return new ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory();
            if (lp.EndsWith(".mdb")) return new ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory();
            return new ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory();
        }
    }
}
