// Stand-in for the host's name mapping objects (INameMapping) that the GeoDatabaseDistributed stand-ins hand out.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.GeoDatabaseDistributed
{
    /// <summary>A dataset's source name, its target name and whether the target workspace already holds that name.</summary>
    public class NameMapping : INameMapping
    {
        internal IName SourceName;
        internal IWorkspace Target;
        public string Name { get; internal set; }
        public string TargetName { get; set; }
        public bool NameConflicts { get { return Target != null && Exists(Target, TargetName); } }
        public IEnumNameMapping Children { get { return null; } }

        /// <summary>The target name followed by the first number (_1, _2, ...) that no dataset of the workspace uses.</summary>
        public string GetSuggestedName(IName pWorkspaceName)
        {
            IWorkspace ws = (pWorkspaceName == null ? null : pWorkspaceName.Open() as IWorkspace) ?? Target;
            for (int i = 1; ; i++)
                if (!Exists(ws, TargetName + "_" + i)) return TargetName + "_" + i;
        }

        internal static bool Exists(IWorkspace ws, string name)
        {
            IEnumDatasetName e = ws.get_DatasetNames(esriDatasetType.esriDTAny);
            e.Reset();
            for (IDatasetName n = e.Next(); n != null; n = e.Next())
                if (string.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase)) return true;
            return false;
        }
    }
}
