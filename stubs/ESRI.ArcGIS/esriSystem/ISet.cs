// Stand-in for the host's type ESRI.ArcGIS.esriSystem.ISet.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public interface ISet
    {
        int Count { get; }
        void Add(object unk);
        void Remove(object unk);
        void RemoveAll();
        bool Find(object unk);
        void Reset();
        object Next();
    }
}
