// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IWorkspace.
using System;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IWorkspace
    {
        string PathName { get; }
        esriWorkspaceType Type { get; }
        IWorkspaceFactory WorkspaceFactory { get; }
        IPropertySet ConnectionProperties { get; }
        IEnumDataset Datasets(esriDatasetType datasetType);
        IEnumDataset get_Datasets(esriDatasetType datasetType);
        IEnumDatasetName DatasetNames(esriDatasetType datasetType);
        IEnumDatasetName get_DatasetNames(esriDatasetType datasetType);
        bool IsDirectory();
        bool Exists();
        void ExecuteSQL(string sqlStmt);
    }
}
