// Stand-in for the host's type ESRI.ArcGIS.Catalog.GxFilterBasicTypes.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Framework;

namespace ESRI.ArcGIS.Catalog
{
    public class GxFilterBasicTypes : IGxObjectFilter
    {
        // A catalog filter that shows and lets the user choose every basic data object.
        public string Name => "Basic Types";
        public string Description => "Basic data types";
        public bool CanChooseObject(IGxObject @object, ref esriDoubleClickResult result) { result = esriDoubleClickResult.esriDCRDefault; return @object != null; }
        /// <summary>
        /// This stub shows any non-null object, where ArcObjects shows only objects of the basic
        /// data types.
        /// </summary>
        public bool CanDisplayObject(IGxObject @object) => @object != null;
        public bool CanSaveObject(IGxObject Location, string newObjectName, ref bool objectAlreadyExists)
        {
            objectAlreadyExists = Location != null && System.IO.Directory.Exists(Location.FullName) &&
                (System.IO.File.Exists(System.IO.Path.Combine(Location.FullName, newObjectName)) || System.IO.Directory.Exists(System.IO.Path.Combine(Location.FullName, newObjectName)));
            return Location != null;
        }
    }
}
