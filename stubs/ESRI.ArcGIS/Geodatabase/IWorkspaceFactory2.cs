// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IWorkspaceFactory2.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IWorkspaceFactory2 : IWorkspaceFactory
    {
        IWorkspace OpenFromString(string connectStr, int hWnd);
    }
}
