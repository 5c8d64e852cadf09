// Stand-in for the host's type ESRI.ArcGIS.Catalog.IGxObjectFilter.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Framework;

namespace ESRI.ArcGIS.Catalog
{
    public interface IGxObjectFilter
    {
        string Name { get; }
        string Description { get; }
        bool CanChooseObject(IGxObject @object, ref esriDoubleClickResult result);
        bool CanDisplayObject(IGxObject @object);
        bool CanSaveObject(IGxObject Location, string newObjectName, ref bool objectAlreadyExists);
    }
}
