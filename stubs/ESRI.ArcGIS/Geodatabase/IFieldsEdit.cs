// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IFieldsEdit.
using System;
using System.Runtime.CompilerServices;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IFieldsEdit : IFields
    {
        void AddField(IField field);
        void DeleteField(IField field);
        void DeleteAllFields();
        int FieldCount_2 { set; }
        new int FieldCount { get; set; }
        [IndexerName("Field_2")]
        IField this[int index] { get; set; }
    }
}
