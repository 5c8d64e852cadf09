// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IDataset.
using System;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IDataset
    {
        string Name { get; }
        string BrowseName { get; set; }
        esriDatasetType Type { get; }
        string Category { get; }
        IWorkspace Workspace { get; }
        IName FullName { get; }
        IEnumDataset Subsets { get; }
        IPropertySet PropertySet { get; }
        bool CanCopy();
        bool CanDelete();
        bool CanRename();
        void Delete();
        void Rename(string name);
        IDataset Copy(string copyName, IWorkspace copyWorkspace);
    }
}
