// Stand-in for the host's class ESRI.ArcGIS.Editor.Editor: the object editor, an extension of the map
// application named "ESRI Object Editor" (ProgID esriEditor.Editor).
// For the start program: create it with `new ESRI.ArcGIS.Editor.Editor()`, start it as an application
// extension (Startup(ref application)) and hand it out from FindExtensionByName("ESRI Object Editor").
// Its Startup starts the editor extensions registered through ADF.CATIDs.EditorExtensions (each gets this
// editor in its own Startup). A caller (the host or a test) creates a feature through CreateFeature, which
// raises OnCreateFeature before the feature is stored, as the host's editor does.
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.ADF.CATIDs;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Editor
{
    [ProgId("esriEditor.Editor")]
    public class Editor : IEditor, IEditEvents_Event, IEditLayers, IExtension, ISnapEnvironment
    {
        /// <summary>No snap agents here: the point stays where it is.</summary>
        public bool SnapPoint(ESRI.ArcGIS.Geometry.IPoint point) { return false; }

        public const string ExtensionName = "ESRI Object Editor";

        private readonly List<IExtension> extensions = new List<IExtension>();
        private readonly List<IFeature> selection = new List<IFeature>();
        private bool hasEdits;

        public event IEditEvents_OnCreateFeatureEventHandler OnCreateFeature;
        public event IEditEvents_OnCurrentLayerChangedEventHandler OnCurrentLayerChanged;
        public event IEditEvents_OnSketchFinishedEventHandler OnSketchFinished;

        /// <summary>What the editor was started with (the application).</summary>
        public object Application { get; private set; }

        /// <summary>The editor extensions started so far.</summary>
        public IList<IExtension> Extensions { get { return extensions.AsReadOnly(); } }

        public string Name { get { return ExtensionName; } }

        public void Startup(ref object initializationData)
        {
            Application = initializationData;
            StartExtensions();
        }

        public void Shutdown()
        {
            foreach (IExtension ext in extensions) ext.Shutdown();
            extensions.Clear();
        }

        /// <summary>Creates and starts each registered editor extension not started yet.</summary>
        public void StartExtensions()
        {
            foreach (Guid clsid in Registrations.Get("EditorExtensions"))
            {
                if (extensions.Exists(e => e.GetType().GUID == clsid)) continue;
                Type t = FindClass(clsid);
                if (t == null) continue;
                IExtension ext = Activator.CreateInstance(t) as IExtension;
                if (ext == null) continue;
                object me = this;
                ext.Startup(ref me);
                extensions.Add(ext);
            }
        }

        private static Type FindClass(Guid clsid)
        {
            foreach (Assembly a in AppDomain.CurrentDomain.GetAssemblies())
            {
                Type[] types;
                try { types = a.GetTypes(); }
                catch (ReflectionTypeLoadException ex) { types = ex.Types; }
                foreach (Type t in types)
                    if (t != null && t.IsClass && !t.IsAbstract && t.GUID == clsid) return t;
            }
            return null;
        }

        /// <summary>An extension by its class id ("{guid}"), ProgID, full class name or name.</summary>
        public IExtension FindExtension(UID extensionID)
        {
            string key = Convert.ToString(extensionID == null ? null : extensionID.Value) ?? "";
            foreach (IExtension ext in extensions)
            {
                Type t = ext.GetType();
                ProgIdAttribute progId = (ProgIdAttribute)Attribute.GetCustomAttribute(t, typeof(ProgIdAttribute));
                Guid g;
                if ((Guid.TryParse(key.Trim('{', '}'), out g) && g == t.GUID)
                    || (progId != null && string.Equals(progId.Value, key, StringComparison.OrdinalIgnoreCase))
                    || string.Equals(t.FullName, key, StringComparison.OrdinalIgnoreCase)
                    || string.Equals(ext.Name, key, StringComparison.OrdinalIgnoreCase))
                    return ext;
            }
            return null;
        }

        // Edit session
        public esriEditState EditState { get; private set; }
        public IWorkspace EditWorkspace { get; private set; }
        public IEditTask CurrentTask { get; set; }

        public void StartEditing(IWorkspace workspace)
        {
            EditWorkspace = workspace;
            EditState = esriEditState.esriStateEditing;
            hasEdits = false;
        }

        public void StopEditing(bool saveChanges)
        {
            EditState = esriEditState.esriStateNotEditing;
            EditWorkspace = null;
            hasEdits = false;
        }

        public void StartOperation() { }
        public void StopOperation(string menuText) { }
        public void AbortOperation() { }
        public bool HasEdits() { return hasEdits; }

        /// <summary>Creates a feature in the class as the editor does: the new feature gets the shape,
        /// OnCreateFeature is raised (listeners may set its values), then it is stored and selected.</summary>
        public IFeature CreateFeature(IFeatureClass featureClass, IGeometry shape)
        {
            IFeature feature = featureClass.CreateFeature();
            if (shape != null) feature.Shape = shape;
            if (OnCreateFeature != null) OnCreateFeature(feature);
            feature.Store();
            hasEdits = true;
            selection.Clear();
            selection.Add(feature);
            return feature;
        }

        public IEnumFeature EditSelection { get { return new FeatureEnum(selection.ToArray()); } }

        // Layers
        public IFeatureLayer CurrentLayer { get; private set; }
        /// <summary>The map being edited.</summary>
        public ESRI.ArcGIS.Carto.IMap Map { get; set; }
        /// <summary>A layer is editable when its feature class is in the workspace being edited.</summary>
        public bool IsEditable(IFeatureLayer layer)
        {
            var ds = layer == null ? null : layer.FeatureClass as IDataset;
            return ds != null && EditWorkspace != null && ReferenceEquals(ds.Workspace, EditWorkspace);
        }

        public void SetCurrentLayer(IFeatureLayer layer, int subtype)
        {
            CurrentLayer = layer;
            if (OnCurrentLayerChanged != null) OnCurrentLayerChanged();
        }

        private sealed class FeatureEnum : IEnumFeature
        {
            private readonly IFeature[] items;
            private int next;
            public FeatureEnum(IFeature[] items) { this.items = items; }
            public IFeature Next() { return next < items.Length ? items[next++] : null; }
            public void Reset() { next = 0; }
        }
    }
}
