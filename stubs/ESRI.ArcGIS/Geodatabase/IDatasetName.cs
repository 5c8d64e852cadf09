// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IDatasetName.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IDatasetName
    {
        string Name { get; set; }
        esriDatasetType Type { get; }
        string Category { get; set; }
        IWorkspaceName WorkspaceName { get; set; }
        IEnumDatasetName SubsetNames { get; }
    }
}
