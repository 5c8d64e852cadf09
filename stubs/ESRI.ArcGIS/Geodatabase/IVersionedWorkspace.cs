// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IVersionedWorkspace.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IVersionedWorkspace
    {
        IVersion DefaultVersion { get; }
        IVersion FindVersion(string name);
    }
}
