// Stand-in for the host's type ESRI.ArcGIS.Geoprocessing.GPUtilities: opens datasets named by a catalog path
// (folder\name) through the stand-in's workspace factories. Paths are matched without regard to case, as on
// the host's file system.
using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    [ProgId("esriGeoprocessing.GPUtilities")]
    public class GPUtilities : IGPUtilities, IGPUtilities2
    {
        private IWorkspaceEdit _editSession;
        private object _workspace;

        /// <summary>The workspace of the dataset opened or edited last.</summary>
        public object Workspace => _workspace;

        public void SetupEditSession(IClass inputClass)
        {
            var ws = ((IDataset)inputClass).Workspace;
            _workspace = ws;
            var we = ws as IWorkspaceEdit;
            if (we == null) return;
            if (!we.IsBeingEdited()) { we.StartEditing(false); _editSession = we; }
            we.StartEditOperation();
        }

        public void CleanupEditSession(bool abortEdits)
        {
            var we = _editSession ?? _workspace as IWorkspaceEdit;
            if (we == null) return;
            if (abortEdits) we.AbortEditOperation(); else we.StopEditOperation();
            if (_editSession != null) { _editSession.StopEditing(!abortEdits); _editSession = null; }
        }

        public void StartEditOperation(IWorkspace workspace, bool withUndoRedo) { ((IWorkspaceEdit)workspace).StartEditOperation(); }
        public void StopEditOperation(IWorkspace workspace, string operationName) { ((IWorkspaceEdit)workspace).StopEditOperation(); }

        /// <summary>The feature class, table or raster dataset the catalog path names.</summary>
        public IDataset OpenDatasetFromLocation(string catalogPath)
        {
            try { return (IDataset)OpenFeatureClassFromString(catalogPath); } catch (Exception) { }
            try { return (IDataset)OpenRasterDatasetFromString(catalogPath); } catch (Exception) { }
            return (IDataset)OpenTableFromString(catalogPath);
        }

        public object OpenFromString(string catalogPath) { return OpenDatasetFromLocation(catalogPath); }

        /// <summary>A table value or a catalog path to one; the query filter is null (no definition query here).</summary>
        public void DecodeTableView(object value, out ITable table, out IQueryFilter queryFilter)
        {
            table = value as ITable ?? OpenTableFromString(Convert.ToString(value));
            queryFilter = null;
        }

        public IFeatureClass OpenFeatureClassFromString(string catalogPath)
        {
            string folder, name;
            Split(catalogPath, out folder, out name);
            var ws = (IFeatureWorkspace)WorkspaceFactoryBase.FromProgID(null, folder).OpenFromFile(folder, 0);
            return ws.OpenFeatureClass(name);
        }

        public ITable OpenTableFromString(string catalogPath)
        {
            string folder, name;
            Split(catalogPath, out folder, out name);
            var ws = (IFeatureWorkspace)WorkspaceFactoryBase.FromProgID(null, folder).OpenFromFile(folder, 0);
            return ws.OpenTable(name);
        }
        public IRasterDataset OpenRasterDatasetFromString(string catalogPath)
        {
            string folder, name;
            Split(catalogPath, out folder, out name);
            var ws = (IRasterWorkspace)new RasterWorkspaceFactory().OpenFromFile(folder, 0);
            return ws.OpenRasterDataset(name);
        }

        /// <summary>The existing folder (found ignoring case) and the dataset name in it.</summary>
        private static void Split(string catalogPath, out string folder, out string name)
        {
            if (string.IsNullOrEmpty(catalogPath)) throw new COMException("No catalog path is given.");
            string[] parts = catalogPath.Replace('\\', '/').Split('/');
            string dir = Path.IsPathRooted(catalogPath.Replace('\\', '/')) ? "/" : Directory.GetCurrentDirectory();
            for (int i = 0; i < parts.Length - 1; i++)
            {
                if (parts[i].Length == 0) continue;
                string next = Path.Combine(dir, parts[i]);
                if (!Directory.Exists(next) && Directory.Exists(dir))
                    next = Directory.GetDirectories(dir).FirstOrDefault(d => string.Equals(Path.GetFileName(d), parts[i], StringComparison.OrdinalIgnoreCase)) ?? next;
                dir = next;
            }
            folder = dir;
            string last = parts[parts.Length - 1];
            name = last;
            if (Directory.Exists(dir))
            {
                var file = Directory.GetFileSystemEntries(dir).FirstOrDefault(f => string.Equals(Path.GetFileNameWithoutExtension(f), Path.GetFileNameWithoutExtension(last), StringComparison.OrdinalIgnoreCase)
                    || string.Equals(Path.GetFileName(f), last, StringComparison.OrdinalIgnoreCase));
                if (file != null) name = Path.GetFileName(file);
            }
        }
    }
}
