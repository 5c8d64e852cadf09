// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.CodedValueDomain.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>A domain of codes and their names, in the order added.</summary>
    [ProgId("esriGeodatabase.CodedValueDomain")]
    public class CodedValueDomain : DomainBase, ICodedValueDomain
    {
        private readonly List<KeyValuePair<object, string>> codes = new List<KeyValuePair<object, string>>();
        public override esriDomainType Type { get { return esriDomainType.esriDTCodedValue; } }
        public int CodeCount { get { return codes.Count; } }
        string ICodedValueDomain.Name(int index) { return codes[index].Value; }
        public string get_Name(int index) { return codes[index].Value; }
        object ICodedValueDomain.Value(int index) { return codes[index].Key; }
        public object get_Value(int index) { return codes[index].Key; }
        public void AddCode(object value, string name)
        {
            if (codes.Exists(c => Equals(Convert.ToString(c.Key), Convert.ToString(value))))
                throw new COMException("The code " + value + " is already in the domain " + Name + ".");
            codes.Add(new KeyValuePair<object, string>(value, name));
        }
        public void DeleteCode(object value) { codes.RemoveAll(c => Equals(Convert.ToString(c.Key), Convert.ToString(value))); }
    }
}
