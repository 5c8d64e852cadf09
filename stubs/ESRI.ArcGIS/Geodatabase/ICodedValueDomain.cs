// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.ICodedValueDomain.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface ICodedValueDomain
    {
        int CodeCount { get; }
        string Name(int index);
        object Value(int index);
        string get_Name(int index);
        object get_Value(int index);
        void AddCode(object value, string name);
        void DeleteCode(object value);
    }
}
