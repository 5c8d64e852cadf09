// Stand-in for the host's type ESRI.ArcGIS.Catalog.GxFilterWorkspaces.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Framework;

namespace ESRI.ArcGIS.Catalog
{
    public class GxFilterWorkspaces : IGxObjectFilter
    {
        // A catalog filter for workspaces: folders and geodatabases (.gdb, .mdb, .sde).
        public string Name => "Workspaces";
        public string Description => "Workspaces";
        public bool CanChooseObject(IGxObject @object, ref esriDoubleClickResult result) { result = esriDoubleClickResult.esriDCRChooseAndDismiss; return CanDisplayObject(@object); }
        public bool CanDisplayObject(IGxObject @object)
        {
            if (@object == null) return false;
            string p = @object.FullName ?? @object.Name ?? "";
            string e = System.IO.Path.GetExtension(p).ToLowerInvariant();
            // Judged by path alone here: an existing folder, or a .gdb, .mdb or .sde name that
            // need not exist.
            return System.IO.Directory.Exists(p) || e == ".gdb" || e == ".mdb" || e == ".sde";
        }
        public bool CanSaveObject(IGxObject Location, string newObjectName, ref bool objectAlreadyExists)
        {
            objectAlreadyExists = Location != null && System.IO.Directory.Exists(System.IO.Path.Combine(Location.FullName ?? "", newObjectName ?? ""));
            return Location != null;
        }
    }
}
