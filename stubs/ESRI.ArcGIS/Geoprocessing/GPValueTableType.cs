// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPValueTableType: keeps its columns; makes value tables of them.
using System.Collections.Generic;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPValueTableType : IGPValueTableType
    {
        public readonly List<IGPDataType> Columns = new List<IGPDataType>();
        public readonly List<string> ColumnNames = new List<string>();
        /// <summary>
        /// The width and domain are ignored here; the library keeps both with each column.
        /// </summary>
        public void AddDataType(IGPDataType dataType, string name, int width, IGPDomain domain = null) { Columns.Add(dataType); ColumnNames.Add(name); }
        public string Name { get { return "GPValueTableType"; } }
        public string DisplayName { get { return "Value Table"; } }
        public IGPValue CreateValue(string text)
        {
            var v = new GPValueTable();
            foreach (var c in Columns) v.AddDataType(c);
            v.SetAsText(text);
            return v;
        }
    }
}
