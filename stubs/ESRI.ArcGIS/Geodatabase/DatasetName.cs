// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.DatasetName.
using System;
using System.Collections.Generic;
using ESRI.ArcGIS.esriSystem;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>The name of a dataset in a workspace; Open finds it there by its type.</summary>
    public class DatasetName : IDatasetName, IName
    {
        public string Name { get; set; } = "";
        public virtual esriDatasetType Type { get; set; } = esriDatasetType.esriDTAny;
        public string Category { get; set; } = "";
        public IWorkspaceName WorkspaceName { get; set; }
        /// <summary>The names of the datasets a feature dataset holds; none for another dataset.</summary>
        public IEnumDatasetName SubsetNames
        {
            get
            {
                var names = new List<IDatasetName>();
                var subsets = Type == esriDatasetType.esriDTFeatureDataset ? ((IDataset)Open()).Subsets : null;
                for (var d = subsets == null ? null : subsets.Next(); d != null; d = subsets.Next()) names.Add((IDatasetName)d.FullName);
                return new EnumDatasetName(names);
            }
        }
        public string NameString { get { return (WorkspaceName == null ? "" : WorkspaceName.PathName + "|") + Name; } set { } }
        public virtual object Open()
        {
            var ws = (Workspace)((IName)WorkspaceName).Open();
            switch (Type)
            {
                case esriDatasetType.esriDTFeatureClass: return ws.OpenFeatureClass(Name);
                case esriDatasetType.esriDTTable: return ws.OpenTable(Name);
                case esriDatasetType.esriDTFeatureDataset: return ws.OpenFeatureDataset(Name);
                case esriDatasetType.esriDTRasterDataset: return ws.OpenRasterDataset(Name);
            }
            return ws.OpenTable(Name);
        }
    }
}
