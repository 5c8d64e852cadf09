// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IRasterCatalog.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IRasterCatalog
    {
    }
}
