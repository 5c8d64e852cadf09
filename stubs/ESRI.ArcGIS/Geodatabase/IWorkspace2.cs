// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IWorkspace2.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IWorkspace2
    {
        bool NameExists(esriDatasetType type, string name);
        bool get_NameExists(esriDatasetType type, string name);
    }
}
