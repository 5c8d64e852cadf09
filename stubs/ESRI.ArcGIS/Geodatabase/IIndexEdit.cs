// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IIndexEdit.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IIndexEdit
    {
        /// <summary>
        /// ArcObjects has only the write-only _2 setters; this stub adds members that can also be
        /// read.
        /// </summary>
        string Name { get; set; }
        IFields Fields { get; set; }
        bool IsUnique { get; set; }
        bool IsAscending { get; set; }
        string Name_2 { set; }
        IFields Fields_2 { set; }
        bool IsUnique_2 { set; }
        bool IsAscending_2 { set; }
    }
}
