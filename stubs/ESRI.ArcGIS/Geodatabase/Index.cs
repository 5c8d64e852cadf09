// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.Index.
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>An index definition: name, fields, unique, ascending.</summary>
    [ProgId("esriGeodatabase.Index")]
    public class Index : IIndex, IIndexEdit
    {
        public string Name { get; set; } = "";
        public IFields Fields { get; set; }
        public bool IsUnique { get; set; }
        public bool IsAscending { get; set; } = true;
        public string Name_2 { set { Name = value; } }
        public IFields Fields_2 { set { Fields = value; } }
        public bool IsUnique_2 { set { IsUnique = value; } }
        public bool IsAscending_2 { set { IsAscending = value; } }
    }
}
