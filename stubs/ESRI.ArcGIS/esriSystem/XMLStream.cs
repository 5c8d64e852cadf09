// Stand-in for the host's type ESRI.ArcGIS.esriSystem.XMLStream.
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace ESRI.ArcGIS.esriSystem
{
    /// <summary>An in-memory XML text that an XMLWriter writes into and an XMLReader reads from.</summary>
    [ProgId("esriSystem.XMLStream")]
    public class XMLStream : IXMLStream, IStream
    {
        internal string Text = "";
        public void LoadFromString(string s) { Text = s ?? ""; }
        public void LoadFromBytes(ref byte[] bytes) { Text = bytes == null ? "" : Encoding.UTF8.GetString(bytes); }
        public void LoadFromFile(string fileName) { Text = File.ReadAllText(fileName); }
        public string SaveToString() { return Text; }
        public byte[] SaveToBytes() { return Encoding.UTF8.GetBytes(Text); }
        public void SaveToFile(string fileName) { File.WriteAllText(fileName, Text); }
        public void Reset() { }
    }
}
