// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IWorkspaceFactory.
using System;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IWorkspaceFactory
    {
        esriWorkspaceType WorkspaceType { get; }
        IWorkspace OpenFromFile(string fileName, int hWnd);
        IWorkspace Open(IPropertySet connectionProperties, int hWnd);
        IWorkspaceName Create(string parentDirectory, string name, IPropertySet connectionProperties, int hWnd);
        bool IsWorkspace(string fileName);
        string GetWorkspaceDescription(bool plural);
        UID GetClassID();
    }
}
