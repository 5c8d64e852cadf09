// Stand-in for the host's type ESRI.ArcGIS.esriSystem.IXMLSerializer.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public interface IXMLSerializer
    {
        void WriteObject(IXMLWriter writer, IPropertySet environment, IXMLFlags flags, string elementName, string elementURI, object obj);
        object ReadObject(IXMLReader reader, IPropertySet environment, IXMLFlags flags);
        string SaveToString(object obj, IPropertySet environment, IXMLFlags flags);
        object LoadFromString(string xml, IPropertySet environment, IXMLFlags flags);
    }
}
