// Stand-in base of the layers that are the IDataset of the data they show (as the host's feature and raster layers
// are): each member is that of the layer's dataset.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Carto
{
    public abstract class DatasetLayer : IDataset
    {
        protected abstract IDataset Dataset { get; }
        string IDataset.Name { get { return Dataset.Name; } }
        string IDataset.BrowseName { get { return Dataset.BrowseName; } set { Dataset.BrowseName = value; } }
        esriDatasetType IDataset.Type { get { return Dataset.Type; } }
        string IDataset.Category { get { return Dataset.Category; } }
        IWorkspace IDataset.Workspace { get { return Dataset.Workspace; } }
        ESRI.ArcGIS.esriSystem.IName IDataset.FullName { get { return Dataset.FullName; } }
        IEnumDataset IDataset.Subsets { get { return Dataset.Subsets; } }
        ESRI.ArcGIS.esriSystem.IPropertySet IDataset.PropertySet { get { return Dataset.PropertySet; } }
        bool IDataset.CanCopy() { return Dataset.CanCopy(); }
        bool IDataset.CanDelete() { return Dataset.CanDelete(); }
        bool IDataset.CanRename() { return Dataset.CanRename(); }
        void IDataset.Delete() { Dataset.Delete(); }
        void IDataset.Rename(string name) { Dataset.Rename(name); }
        IDataset IDataset.Copy(string copyName, IWorkspace copyWorkspace) { return Dataset.Copy(copyName, copyWorkspace); }
    }
}
