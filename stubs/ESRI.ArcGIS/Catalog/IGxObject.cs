// Stand-in for the host's type ESRI.ArcGIS.Catalog.IGxObject.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Framework;

namespace ESRI.ArcGIS.Catalog
{
    /// <summary>
    /// Only two of the members ArcObjects declares on this interface.
    /// </summary>
    public interface IGxObject
    {
        string Name { get; }
        string FullName { get; }
    }
}
