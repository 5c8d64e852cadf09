// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IVersionEdit3.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IVersionEdit3
    {
        bool Reconcile3(string targetVersionName, bool acquireLock, bool abortIfConflicts);
    }
}
