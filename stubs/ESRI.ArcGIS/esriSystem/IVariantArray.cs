// Stand-in for the host's type ESRI.ArcGIS.esriSystem.IVariantArray.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public interface IVariantArray
    {
        int Count { get; }
        object Element(int index);
        object get_Element(int index);
        void Add(object element);
        void Insert(int index, object element);
        void Remove(int index);
        void RemoveAll();
        void Clear();
    }
}
