// Stand-in for the host's type ESRI.ArcGIS.Catalog.IGxLayer.
using System;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.Catalog
{
    public interface IGxLayer
    {
        ILayer Layer { get; set; }
    }
}
