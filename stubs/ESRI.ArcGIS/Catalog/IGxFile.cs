// Stand-in for the host's type ESRI.ArcGIS.Catalog.IGxFile.
using System;

namespace ESRI.ArcGIS.Catalog
{
    public interface IGxFile
    {
        string Path { get; set; }
    }
}
