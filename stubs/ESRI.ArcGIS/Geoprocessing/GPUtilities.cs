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
    public class GPUtilities : IGPUtilities, IGPUtilities2, IGPUtilities3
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

        public void CleanupEditSession(bool abortEdits = false)
        {
            var we = _editSession ?? _workspace as IWorkspaceEdit;
            if (we == null) return;
            if (abortEdits) we.AbortEditOperation(); else we.StopEditOperation();
            if (_editSession != null) { _editSession.StopEditing(!abortEdits); _editSession = null; }
        }

        public void StartEditOperation(IWorkspace workspace, bool withUndoRedo) { ((IWorkspaceEdit)workspace).StartEditOperation(); }
        public void StopEditOperation(IWorkspace workspace, string operationName) { ((IWorkspaceEdit)workspace).StopEditOperation(); }

        /// <summary>The feature class, table or raster dataset the catalog path names; a folder gives its workspace; null where there is none.</summary>
        public IDataset OpenDatasetFromLocation(string catalogPath)
        {
            string dir = (catalogPath ?? "").Replace('\\', '/');
            if (dir.Length > 0 && Directory.Exists(dir)) return (IDataset)WorkspaceFactoryBase.FromProgID(null, dir).OpenFromFile(dir, 0);
            try { return (IDataset)OpenFeatureClassFromString(catalogPath); } catch (Exception) { }
            try { return (IDataset)OpenRasterDatasetFromString(catalogPath); } catch (Exception) { }
            try { return (IDataset)OpenTableFromString(catalogPath); } catch (Exception) { return null; }
        }

        public object OpenFromString(string catalogPath) { return OpenDatasetFromLocation(catalogPath); }

        /// <summary>A table value, a layer or view name, the name of a standalone table of the map or a catalog path to a
        /// table; the query filter is a layer's or view's.</summary>
        public void DecodeTableView(object value, out ITable table, out IQueryFilter queryFilter)
        {
            string text = value is IGPValue ? ((IGPValue)value).GetAsText() : Convert.ToString(value);
            string where;
            queryFilter = null;
            // A layer or view by its name: its feature class, its definition query and selection as the filter.
            if (!(value is ITable) && GeoProcessor.DecodeView(text, out table, out where))
            {
                if (where.Length > 0) queryFilter = new QueryFilter { WhereClause = where };
                return;
            }
            table = value as ITable ?? GeoProcessor.MapTable(text) ?? OpenTableFromString(text);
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

        /// <summary>The tools run in the application (the start makes one).</summary>
        public bool InApplication { get { return true; } }
        public bool CanAddToMap { get { return InApplication; } }

        private static ESRI.ArcGIS.Carto.IMap FocusMap
        {
            get { return ((ESRI.ArcGIS.ArcMapUI.IMxDocument)new ESRI.ArcGIS.Framework.AppRef().Document).FocusMap; }
        }

        /// <summary>A parameter's value, or the value itself.</summary>
        public IGPValue UnpackGPValue(object parameter)
        {
            var p = parameter as IGPParameter;
            return p != null ? p.Value : parameter as IGPValue;
        }

        public void PackGPValue(IGPValue value, IGPParameter parameter) { ((IGPParameterEdit)parameter).Value = value; }

        public IGPValue CreateParameterValue(string text, IGPDataType dataType, esriGPParameterDirection direction)
        {
            if (dataType != null) return dataType.CreateValue(text);
            var s = new GPString(); s.SetAsText(text); return s;
        }

        /// <summary>One message a parameter: an error when a required input has no value or its value is outside the domain.</summary>
        public IGPMessages InternalValidate(ESRI.ArcGIS.esriSystem.IArray paramInfo, ESRI.ArcGIS.esriSystem.IArray paramValues, bool updateValues, bool allowDerived, IGPEnvironmentManager envMgr)
        {
            var msgs = new GPMessages();
            for (int i = 0; i < paramValues.Count; i++)
            {
                var p = paramValues.get_Element(i) as IGPParameter;
                var v = UnpackGPValue(paramValues.get_Element(i));
                var m = new GPMessage();
                if (p != null && p.ParameterType == esriGPParameterType.esriGPParameterTypeRequired && (v == null || v.IsEmpty()))
                    m = new GPMessage(esriGPMessageType.esriGPMessageTypeError, 735, (p.DisplayName ?? p.Name) + ": Value is required");
                else if (p != null && p.Domain != null && v != null && !v.IsEmpty())
                {
                    // A list of values is checked member by member.
                    var mv = v as IGPMultiValue;
                    for (int k = 0; k < (mv == null ? 1 : mv.Count) && !m.IsError(); k++)
                    {
                        var d = p.Domain.ValidateValue(mv == null ? v : mv.get_Value(k));
                        if (d != null && d.IsError()) m = (GPMessage)d;
                    }
                }
                msgs.Add(m);
            }
            return msgs;
        }

        /// <summary>A data element whose catalog path is the named dataset's workspace path and name.</summary>
        public IDataElement MakeDataElementFromNameObject(ESRI.ArcGIS.esriSystem.IName nameObject)
        {
            var dn = (IDatasetName)nameObject;
            string ws = dn.WorkspaceName == null ? "" : dn.WorkspaceName.PathName;
            var de = new DETable();
            de.CatalogPath = ws == "" ? dn.Name : Path.Combine(ws, dn.Name);
            de.Name = dn.Name;
            return de;
        }

        public IDataElement CreateDataElement(string catalogPath, IGPDataType dataType, string workspace)
        {
            IDataElement de;
            if (dataType is GPRasterLayerType) de = new DERasterDataset();
            else if (dataType is GPFeatureLayerType) de = new DEFeatureClass();
            else de = new DETable();
            de.CatalogPath = catalogPath;
            de.Name = Path.GetFileNameWithoutExtension((catalogPath ?? "").Replace('\\', '/'));
            return de;
        }

        /// <summary>The table the value names, as a data element with a copy of its fields.</summary>
        public IDETable DecodeDETable(IGPValue value)
        {
            var table = OpenTableFromString(value.GetAsText());
            var fc = table as IFeatureClass;
            IDETable de = fc != null ? (IDETable)new DEFeatureClass() : new DETable();
            ((IDataElement)de).CatalogPath = value.GetAsText();
            ((IDataElement)de).Name = ((IDataset)table).Name;
            // A copy: the element describes the table; a field added to it is not added to the table.
            de.Fields = (IFields)((ESRI.ArcGIS.esriSystem.IClone)table.Fields).Clone();
            return de;
        }

        public void DecodeFeatureLayer(IGPValue value, out IFeatureClass featureClass, out IQueryFilter queryFilter)
        {
            var layer = FindMapLayer(value.GetAsText()) as ESRI.ArcGIS.Carto.IFeatureLayer;
            featureClass = layer != null ? layer.FeatureClass : OpenFeatureClassFromString(value.GetAsText());
            queryFilter = null;
        }

        /// <summary>The layer of the map the value names, or the layer the geoprocessor's tools made of that name (MakeFeatureLayer),
        /// or a new layer of the feature class or raster its catalog path names.</summary>
        public ESRI.ArcGIS.Carto.ILayer DecodeLayer(IGPValue value)
        {
            var layer = FindMapLayer(value.GetAsText());
            object view = null;
            lock (GeoProcessor.Views) GeoProcessor.Views.TryGetValue(value.GetAsText(), out view);
            layer = layer ?? view as ESRI.ArcGIS.Carto.ILayer;
            if (layer != null) return layer;
            var ds = OpenDatasetFromLocation(value.GetAsText());
            if (ds is IFeatureClass) return new ESRI.ArcGIS.Carto.FeatureLayer { FeatureClass = (IFeatureClass)ds, Name = ds.Name };
            return ds is IRasterDataset ? OpenRasterLayerFromString(value.GetAsText()) : null;
        }

        public void DecodeRasterLayer(IGPValue value, out object rasterDataset)
        {
            var layer = FindMapLayer(value.GetAsText()) as ESRI.ArcGIS.Carto.IRasterLayer;
            rasterDataset = layer != null ? (object)(layer.Raster as ESRI.ArcGIS.DataSourcesRaster.IRaster2)?.RasterDataset : OpenRasterDatasetFromString(value.GetAsText());
        }

        /// <summary>Puts the feature class or raster the value names into the focus map under the name.</summary>
        public void AddToMap(IGPValue value, string name, bool isTemp = false, object mapLayer = null)
        {
            var ds = OpenDatasetFromLocation(value.GetAsText());
            var fc = ds as IFeatureClass;
            if (fc == null) return;
            var layer = new ESRI.ArcGIS.Carto.FeatureLayer { FeatureClass = fc, Name = name };
            FocusMap.AddLayer(layer);
        }

        public bool Exists(IGPValue value)
        {
            try { return value != null && OpenDatasetFromLocation(value.GetAsText()) != null; } catch (Exception) { return false; }
        }

        public IField FindField(IGPValue value, string fieldName)
        {
            var table = OpenTableFromString(value.GetAsText());
            int i = table.Fields.FindField(fieldName);
            return i < 0 ? null : table.Fields.get_Field(i);
        }

        /// <summary>The layer of the focus map with this name (or whose dataset the path names).</summary>
        public ESRI.ArcGIS.Carto.ILayer FindMapLayer(string name)
        {
            var map = FocusMap;
            for (int i = 0; i < map.LayerCount; i++)
            {
                var l = map.Layer(i);
                if (string.Equals(l.Name, name, StringComparison.OrdinalIgnoreCase)) return l;
            }
            return null;
        }

        /// <summary>The table of the focus map's feature layer or standalone table of this name (null where there is none).</summary>
        public ITable FindMapTable(string name)
        {
            var layer = FindMapLayer(name) as ESRI.ArcGIS.Carto.IFeatureLayer;
            return layer != null ? (ITable)layer.FeatureClass : GeoProcessor.MapTable(name);
        }

        public ESRI.ArcGIS.Carto.IEnumLayer GetMapLayers() { return FocusMap.Layers(null, true); }

        public IDataset OpenDataset(IGPValue value) { return OpenDatasetFromLocation(value.GetAsText()); }

        public void Delete(object value)
        {
            var v = value as IGPValue;
            var ds = OpenDatasetFromLocation(v != null ? v.GetAsText() : Convert.ToString(value));
            if (ds != null && ds.CanDelete()) ds.Delete();
        }

        public IRaster DecodeRaster(IGPValue value)
        {
            var layer = FindMapLayer(value.GetAsText()) as ESRI.ArcGIS.Carto.IRasterLayer;
            return layer != null ? layer.Raster : ((IRasterDataset)OpenRasterDatasetFromString(value.GetAsText())).CreateDefaultRaster();
        }
        /// <summary>A layer of the feature class the path names (null where there is none); a layer file (.lyr) is the
        /// layer of the feature class of its name beside it (no symbology is kept).</summary>
        public ESRI.ArcGIS.Carto.IGeoFeatureLayer OpenFeatureLayerFromString(string catalogPath)
        {
            if (catalogPath != null && catalogPath.EndsWith(".lyr", System.StringComparison.OrdinalIgnoreCase)) catalogPath = catalogPath.Substring(0, catalogPath.Length - 4);
            var fc = OpenFeatureClassFromString(catalogPath);
            return fc == null ? null : new ESRI.ArcGIS.Carto.FeatureLayer { FeatureClass = fc };
        }
        /// <summary>A layer of the raster the path names (null where there is none).</summary>
        public ESRI.ArcGIS.Carto.IRasterLayer OpenRasterLayerFromString(string catalogPath)
        {
            try { if (OpenRasterDatasetFromString(catalogPath) == null) return null; } catch (System.Exception) { return null; }
            var layer = new ESRI.ArcGIS.Carto.RasterLayer();
            layer.CreateFromFilePath(catalogPath);
            return layer;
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
                // The folder as it is spelt on disk; of folders that differ only in case, the one the path goes on in.
                if (Directory.Exists(dir))
                {
                    var candidates = Directory.GetDirectories(dir).Where(d => string.Equals(Path.GetFileName(d), parts[i], StringComparison.OrdinalIgnoreCase))
                        .OrderBy(d => Path.GetFileName(d) == parts[i] ? 0 : 1).ToList();
                    string following = parts[i + 1];
                    next = candidates.FirstOrDefault(d => Directory.GetFileSystemEntries(d).Any(e => Path.GetFileName(e).StartsWith(Path.GetFileNameWithoutExtension(following), StringComparison.OrdinalIgnoreCase)))
                        ?? candidates.FirstOrDefault() ?? next;
                }
                dir = next;
            }
            folder = ESRI.ArcGIS.Geodatabase.Workspace.CatalogWorkspace(dir);
            string last = parts[parts.Length - 1];
            name = last;
            if (Directory.Exists(dir))
            {
                var entries = Directory.GetFileSystemEntries(dir);
                var file = entries.FirstOrDefault(f => string.Equals(Path.GetFileName(f), last, StringComparison.OrdinalIgnoreCase))
                    ?? entries.FirstOrDefault(f => string.Equals(Path.GetFileNameWithoutExtension(f), Path.GetFileNameWithoutExtension(last), StringComparison.OrdinalIgnoreCase)
                        && (Directory.Exists(f) || new[] { ".shp", ".dbf", ".asc" }.Contains(Path.GetExtension(f).ToLowerInvariant())));
                if (file != null) name = Directory.Exists(file) || Path.HasExtension(last) ? Path.GetFileName(file) : Path.GetFileNameWithoutExtension(file);
            }
        }
    }
}
