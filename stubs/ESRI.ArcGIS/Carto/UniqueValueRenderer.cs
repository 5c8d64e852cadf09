// Stand-in for the host's type ESRI.ArcGIS.Carto.UniqueValueRenderer: keeps its value fields.
using System.Collections.Generic;

namespace ESRI.ArcGIS.Carto
{
    [System.Runtime.InteropServices.ProgId("esriCarto.UniqueValueRenderer")]
    public class UniqueValueRenderer : IUniqueValueRenderer, IFeatureRenderer
    {
        private readonly List<string> fields = new List<string>();
        public int FieldCount
        {
            get { return fields.Count; }
            set { while (fields.Count < value) fields.Add(""); if (value >= 0 && fields.Count > value) fields.RemoveRange(value, fields.Count - value); }
        }
        /// <summary>
        /// Read-only here, while ArcObjects also lets Field(index) be set.
        /// </summary>
        public string Field(int index) { return fields[index]; }
    }
}
