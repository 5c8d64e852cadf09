// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.INameMapping.
using System;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface INameMapping
    {
        string Name { get; }
        string TargetName { get; set; }
        bool NameConflicts { get; }
        IEnumNameMapping Children { get; }
        string GetSuggestedName(IName pWorkspaceName);
    }
}
