// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IIndex.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IIndex
    {
        string Name { get; }
        IFields Fields { get; }
        bool IsUnique { get; }
        bool IsAscending { get; }
    }
}
