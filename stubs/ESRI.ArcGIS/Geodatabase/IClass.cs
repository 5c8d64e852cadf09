// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IClass.
using System;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>
    /// Unlike ArcObjects' IClass, this stub has no Extension or ExtensionProperties members.
    /// </summary>
    public interface IClass
    {
        IFields Fields { get; }
        int FindField(string name);
        bool HasOID { get; }
        string OIDFieldName { get; }
        UID CLSID { get; }
        UID EXTCLSID { get; }
        IIndexes Indexes { get; }
        void AddField(IField field);
        void DeleteField(IField field);
        void AddIndex(IIndex index);
        void DeleteIndex(IIndex index);
    }
}
