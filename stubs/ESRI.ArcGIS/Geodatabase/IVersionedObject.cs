// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IVersionedObject.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IVersionedObject
    {
        IVersion Version { get; }
        bool IsRegisteredAsVersioned { get; }
        void RegisterAsVersioned(bool makeVersioned);
    }
}
