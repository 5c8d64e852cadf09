// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IVersion.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IVersion
    {
        string VersionName { get; }
        string PathName { get; }
        string Description { get; }
        void RefreshVersion();
    }
}
