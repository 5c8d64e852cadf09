// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IObject.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IObject : IRow
    {
        IObjectClass Class { get; }
    }
}
