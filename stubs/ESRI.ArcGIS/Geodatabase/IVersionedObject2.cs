// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IVersionedObject2.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IVersionedObject2 : IVersionedObject
    {
    }
}
