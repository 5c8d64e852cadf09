// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.EnumDatasetName.
using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>A list of dataset names read one by one.</summary>
    public class EnumDatasetName : IEnumDatasetName
    {
        private readonly List<IDatasetName> items; private int position;
        public EnumDatasetName(List<IDatasetName> items) { this.items = items; }
        public IDatasetName Next() { return position < items.Count ? items[position++] : null; }
        public void Reset() { position = 0; }
    }
}
