// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.WorkspaceName.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>The name of a workspace: its folder and the ProgID of its factory; Open opens the folder.</summary>
    [ProgId("esriGeodatabase.WorkspaceName")]
    [System.Runtime.InteropServices.Guid("5A350011-E371-11D1-AA82-00C04FA33A15")]
    public class WorkspaceName : IWorkspaceName, IName, IDatasetName
    {
        public string PathName { get; set; } = "";
        public string WorkspaceFactoryProgID { get; set; } = "";
        private string browse;
        public string BrowseName { get { return browse ?? System.IO.Path.GetFileName(PathName); } set { browse = value; } }
        /// <summary>
        /// A category that is set is dropped in this stub, and reading one always asks the factory,
        /// unlike the host, where the category is a read/write property.
        /// </summary>
        public string Category { get { return WorkspaceFactory.GetWorkspaceDescription(false); } set { } }
        public esriWorkspaceType Type { get { return WorkspaceFactory.WorkspaceType; } }
        esriDatasetType IDatasetName.Type { get { return esriDatasetType.esriDTContainer; } }
        public IPropertySet ConnectionProperties { get; set; }
        /// <summary>The factory its ProgID names (a folder factory when none is named).</summary>
        public IWorkspaceFactory WorkspaceFactory { get { return WorkspaceFactoryBase.FromProgID(WorkspaceFactoryProgID, PathName); } }
        public string NameString { get { return PathName; } set { PathName = value; } }
        public object Open()
        {
            if (string.IsNullOrEmpty(PathName) && ConnectionProperties != null) return WorkspaceFactory.Open(ConnectionProperties, 0);
            return WorkspaceFactory.OpenFromFile(PathName, 0);
        }
        string IDatasetName.Name { get { return BrowseName; } set { BrowseName = value; } }
        IWorkspaceName IDatasetName.WorkspaceName { get { return this; } set { } }
        IEnumDatasetName IDatasetName.SubsetNames { get { return ((Workspace)Open()).DatasetNames(esriDatasetType.esriDTAny); } }
    }
}
