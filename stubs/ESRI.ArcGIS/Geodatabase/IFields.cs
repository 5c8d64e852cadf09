// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IFields.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IFields
    {
        int FieldCount { get; }
        /// <summary>
        /// ArcObjects gives C# only get_Field; this plain form exists only in the stub.
        /// </summary>
        IField Field(int index);
        IField get_Field(int index);
        int FindField(string name);
        int FindFieldByAliasName(string name);
    }
}
