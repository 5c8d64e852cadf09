// Stand-in for the host's type ESRI.ArcGIS.esriSystem.IArray.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public interface IArray
    {
        int Count { get; }
        object Element(int index);
        object get_Element(int index);
        void Add(object unk);
        void Insert(int index, object unk);
        void Remove(int index);
        void RemoveAll();
    }
}
