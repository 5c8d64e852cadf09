// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.WorkspaceNameClass.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public class WorkspaceNameClass : WorkspaceName { }
}
