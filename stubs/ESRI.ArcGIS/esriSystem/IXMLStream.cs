// Stand-in for the host's type ESRI.ArcGIS.esriSystem.IXMLStream.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public interface IXMLStream
    {
        void LoadFromString(string s);
        void LoadFromBytes(ref byte[] bytes);
        void LoadFromFile(string fileName);
        string SaveToString();
        byte[] SaveToBytes();
        void SaveToFile(string fileName);
        void Reset();
    }
}
