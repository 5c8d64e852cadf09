// Stand-in for the host's type ESRI.ArcGIS.esriSystem.IPropertySet.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public interface IPropertySet
    {
        int Count { get; }
        void SetProperty(string name, object value);
        object GetProperty(string name);
        void GetAllProperties(out object names, out object values);
        void GetProperties(object names, out object values);
        void SetProperties(object names, object values);
        void RemoveProperty(string name);
        bool IsEqual(IPropertySet propertySet);
    }
}
